/*
 * Fixed string keys naming the plugin's tracked features, such as publishing, linking, loading,
 * importing and opening, plus an application suffix.
 */
namespace ProjectPlugin
{
	public static class FeatureTrackingIds
	{
		public static string ApplicationSuffix => "Advanced";

		public static string eTransmit => "eTransmit";
		public static string DetachFromCentral => "DetachFromCentral";
		public static string PublishPDF => "PublishPDF";
		public static string PublishDWG => "PublishDWG";
		public static string UsingVersionOnPublish => "UsingVersionOnPublish";
		public static string LinkFromProjectWise => "LinkFromProjectWise";
		public static string LinkFromShare => "LinkFromShare";
		public static string PublishRFA => "PublishRFA";
		public static string LoadRFA => "LoadRFA";
		public static string PublishIMPR => "PublishIMPR";
		public static string PublishReport => "PublishReport";
		public static string Import => "Import";
		/// <summary>
		/// The key for opening differs from its property name: Open returns "OpenItem".
		/// </summary>
		public static string Open => "OpenItem";
	}
}
