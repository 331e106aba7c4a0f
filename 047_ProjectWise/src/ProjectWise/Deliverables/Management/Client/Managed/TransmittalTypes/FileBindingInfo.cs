/*
 * A plain data holder of ids and a version number, with no logic.
 */
using System;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
	public class FileBindingInfo
	{
		public string RepositoryId;
		public int VersionNo;
		public Guid FileId;
		public Guid ProjectWiseId;
		public Guid BindId;
	}
}
