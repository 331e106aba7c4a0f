namespace ProjectWise
{
	using System;

	/* Following flags can be used with: NewVersion */

	public partial class Documents
	{
		/// <summary>
		/// Controls "new version" flags.
		/// </summary>
		[Flags]
		public enum NewVersionCreationRule
		{
			/// Copy the related items and links. This bit should be used
			/// with the MR_COPY_RELATED_DOCUMENTS.*/
			KeepRelations = 2, // vldc_KeepRelations

			/// Copy attributes, there must be selectable attribute set exists
			/// for user's location and item type in the datasource. */
			CopyAttrs = 1, // vldc_CopyAttrs

			/// Indicates to add uncondionally. */
			None = 0
		}

		[Flags]
		public enum CreationFlag
		{
			/// Indicate to not create attribute row. */
			NoAttributeRecord = 0x0001, // vcdc_NoAttrRecord

			/// Indicate to create attribute row. */
			CreateAttributeRecord = 0x0002, // vcdc_CreateAttrRecord

			/// Indicate to omit the audit trail */
			NoAuditTrail = 0x0004, // vcdc_NoAuditTrail

			/// Use ref info from file info set */
			UseRefinfoFromFile = 0x0080, // vcdc_UseRefinfoFromFile

			Default = 0,
		}
	}
}
