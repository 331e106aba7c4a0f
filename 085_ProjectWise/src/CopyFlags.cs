namespace ProjectWise
{
	using System;

	/* Following flags can be used with: MoveRename */

	public partial class Documents
	{
		[Flags]
		public enum CopyFlags
		{
			/// Bit to indicate whether file version copy
			/// string is to be copied to target
			/// extra target document info string */
			CopyVersionStr = 0x00400000,

			/// Bit to indicate to copy only archived filebase
			/// information (vs masters) also if this is set MR_COPY_ATTRS
			/// should be supplied. */
			CopyConfblocks = 0x00200000,

			/// Bit to indicate to copy/move only latest version */
			MoveNoVersions = 0x00100000,

			/// Bit to indicate to copy access */
			CopyAccess = 0x00080000,

			/// Bit to indicate to copy all versions also */
			IncludeVersions = 0x00040000,

			/// indicate to log move operation */
			LogMove = 0x00020000,

			/// Bit to indicate to suppress hook calls */
			NoHooks = 0x00010000,

			/// Skip file portion of the request. */
			NoFile = 0x00000020,

			/// Turn the Copy into a Move. */
			Move = 0x00000010,

			/// Skip item set add */
			NoSetItem = 0x00000008,

			/// Omit the attributes. */
			NoAttrs = 0x00000004,

			/// Copy all document attributes if they
			/// exist and policies are set to do so. */
			Attrs = 0x00000002,

			/// Indicates whether existing document can be overwritten.
			/// If the bit is not set, error will be generated if target
			/// document already exists. */
			CanOverwrite = 0x00000001, // vmc_CanOverwrite

			/// Normal copy */
			None = 0x00000000
		}
	}
}
