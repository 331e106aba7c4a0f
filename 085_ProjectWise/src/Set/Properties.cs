namespace ProjectWise.Set
{
	using System;

	/// <summary>
	/// Utility class used by Select function to query document
	/// properties.
	/// </summary>
	public class Properties
	{
		private readonly Buffer Buff;
		private readonly UInt32 Idx;

		/// <summary>
		/// Construct Set.Properties by buffer and index of a member set
		/// description.
		/// </summary>
		internal Properties(Buffer buffer, UInt32 idx)
		{
			this.Buff = buffer;
			this.Idx = idx;
		}

		/// <summary>
		/// Returns an id of the document in the set */
		/// </summary>
		public int Id
		{
			get
			{
				return this.Buff.GetId(Idx);
			}
		}

		/// <summary>
		/// Returns the member id of the document in the set */
		/// </summary>
		public int MemberId
		{
			get
			{
				return this.Buff.GetMemberId(Idx);
			}
		}

		/// <summary>
		/// Returns the transfer behavior for the document in the set */
		/// </summary>
		public TransferType Transfer
		{
			get
			{
				switch(this.Buff.GetTransferType(Idx))
				{
					case "ND":
						return TransferType.Unknown;
					case "CO":
						return TransferType.Checkout;
					case "C":
						return TransferType.Copy;
					default:
						throw new System.InvalidOperationException();
				}
			}
		}

		/// <summary>
		/// Returns the parent document id for which a childs set is queried*/
		/// </summary>
		public DocumentId Parent
		{
			get
			{
				return
					new DocumentId(this.Buff.GetParentGuid(Idx));
			}
		}
			
		/// <summary>
		/// Returns the child guid for the document in the set */
		/// </summary>
		public DocumentId Child
		{
			get
			{
				return
					new DocumentId(this.Buff.GetChildGuid(Idx));
			}
		}

		/// <summary>
		/// Returns the relation for the document in the set */
		/// </summary>
		public RelationType Relation
		{
			get
			{
				return (RelationType)this.Buff.GetRelation(Idx);
			}
		}

		/// <summary>
		/// Returns the type of member the document is in the set */
		/// </summary>
		public Type Type
		{
			get
			{
				return (Type)this.Buff.GetType(Idx);
			}
		}

		/// <summary>
		/// Returns how new member versions should be created. */
		/// </summary>
		public MemberVersioningRule MemberVersioningRule
		{
			get
			{
				return (MemberVersioningRule)(~Buff.GetFlags(Idx) & 1);
			}
		}
	} // class Properties
}
