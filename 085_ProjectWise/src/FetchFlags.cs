namespace ProjectWise
{
	using System;

	/* Following flags can be used with: Download */

	public partial class Documents
	{
		/// <summary>
		/// Controls settings for "fetch" oepration.
		/// </summary>
		[Flags]
		public enum FetchFlags: uint
		{
			/// indicate a fetch for view, make this read-only but watchable */
			View = 0x00040002,

			/// lock the document */
			Lock = 0x00000008,

			/// fetch in partial mode */
			Tileout = 0x02000002,

			/// spool out with reference redline subs */
			RedlinedReferences = 0x80000000,

			/// NOT for public - nested reference tileout, used internally */
			NestedReferences = 0x40000000,

			/// NOT for public - ignore for references related to a redline */
			IgnoreRedlineRel = 0x20000000,

			/// fetches in master as a named set member (not yet supported) */
			MasterAsSet = 0x10000000,

			/// ignore the checked out satellites when checking out document
			IgnoreSatellites = 0x08000000,

			/// perform partial checkout if document is a member of named set
			Partial = 0x02000000,

			/// Used internally to control checkout of references
			DoNotChangeSetIdForCheckedOutReferences = 0x00200000,

			/// perform the streaming fetch if the server supports it
			StreamSupported = 0x00800000,

			/// get the prior uptodatecopy if it exists, fetch master 
			IgnoreExport = 0x00400000,

			/// Ignore the Pointer to UpToDateCopy
			IgnoreUptodatecopy = 0x00200000,

			/// add to MRU */
			AddToMru = 0x00100000,

			/// fetch without creation of audit trail */
			NoAuditTrail = 0x00080000,

			/// NOT for GetDocument, used internall by ViewDocumentList */
			MarkAsView = 0x00040000,

			/// get file(s) out to user, do not change the status */
			GiveOut = 0x00020000,

			/// get servable file(s) should they exist, fail otherwise */
			IgnoreMaster = 0x00010000,

			/// if fetching deliverable, use vault settings (when GiveOut) */
			UseVaultDirs = 0x00008000,

			/// set the change set id for the exported or checkedout document */
			ChangeSetId = 0x00004000,

			/// Used internally */
			ExportReferences = 0x00002000,

			/// Used internally */
			AsSetMembers = 0x00001000,

			/// get file out regardless of any master */
			CopyoutMaster = 0x00000040,

			/// accept prior checkouts, if any, after warnings 
			AcceptCheckouts = 0x00000020,

			/// get the prior export
			UseUptodatecopy = 0x00000010,

			/// Used internally
			Refresh = 0x00000004,

			/// Put file in vault only */
			Copyout = 0x00000002,

			/// perform an export
			Export = 0x00000001,

			/// perform a checkout operation. */
			Checkout = 0x00000000,

			/// fetch the document alone, without its references
			NoChildren = 0x00000100,

			/// hand back the check-out locations of the document
			ReturnCheckoutLocation = 0x00000200,

			/// an export whose copy is not made read-only
			NoReadOnly = Export | 0x00000080,

			/// fetch the references of the document with it
			IncludeReferences = 0x01000000,

			/// overwrite the copy found in the fetch folder
			ForceOverwrite = 0x00000400,
		}
	}
}
