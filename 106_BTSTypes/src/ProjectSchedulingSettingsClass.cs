using BRIRIBEX.Model.Enum;
using WSGSharp;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BTSTypes
{
	/// <summary>
	/// This class is used to interact with all Project SchedulingSettings in a WSG.
	/// </summary>
	public class ProjectSchedulingSettingsClass : GetUpdateClass<BTSTypes.Objects.ProjectSchedulingSettings>
	{

		#region Constructor

#pragma warning disable
		public ProjectSchedulingSettingsClass(WSGSharp.Client client, string className)
			: base(client, className)
		{

		}
#pragma warning restore

		#endregion

	}

}
