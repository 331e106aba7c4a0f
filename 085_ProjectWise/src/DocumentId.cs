namespace ProjectWise
{
	/// <summary>
	/// Represents an PW document id.
	/// </summary>
	public sealed partial class DocumentId : ObjectId
	{
		/// <summary>
		/// Initializes a new instance of the DocumentId class.
		/// </summary>
		/// <param name="globalId">Global identifier of the document.
		/// </param>
		public DocumentId(System.Guid globalId)
			: base(globalId)
		{
		}

		/// <summary>
		/// Restores this id as DocItem.
		/// </summary>
		internal DocItem GetMutableId(Datasource ds)
		{
			return DocumentId.IdsFromGuids(ds, new System.Guid[] { this.PersistentId })[0];
		}

		/// <summary>
		/// Provides access to private member PersistentId of
		/// ObjectId class.
		/// </summary>
		internal static System.Guid GetPersistentId(DocumentId o)
		{
			return o.PersistentId;
		}
	}
}
