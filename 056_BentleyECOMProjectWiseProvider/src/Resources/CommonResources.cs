/*
 * Creates the provider's resource manager on first access and reads its strings. Culture is passed
 * to every lookup; when it is null, ResourceManager uses the current UI culture.
 */
using System.Globalization;
using System.Resources;

namespace Bentley.ECOM.ProjectWiseProvider.Resources
{
	/// <summary>
	/// The provider's strings shared by its parts (CommonResources.resx).
	/// </summary>
	internal static class CommonResources
	{
		private static ResourceManager s_resourceManager;

		internal static ResourceManager ResourceManager
		{
			get
			{
				if (null == s_resourceManager)
					s_resourceManager = new ResourceManager("Bentley.ECOM.ProjectWiseProvider.Resources.CommonResources", typeof(CommonResources).Assembly);
				return s_resourceManager;
			}
		}

		internal static CultureInfo Culture { get; set; }

		internal static string ProviderName
		{
			get { return ResourceManager.GetString("ProviderName", Culture); }
		}
	}
}
