/*
 * Overloads that pass -1 as the extra model argument to the fuller Delete, Modify and Select;
 * DocItem pairs a local project id with a local document id.
 */
namespace ProjectWise
{
	public partial class ReferenceModels
	{
		private readonly Datasource ds;

		internal ReferenceModels(Datasource datasource)
		{
			ds = datasource;
		}

		public void Delete(DocumentId doc)
		{
			Delete(doc, -1);
		}

		public void Modify
		(
		DocumentId doc,
		string name,
		string desc
		)
		{
			Modify(doc, -1, name, desc);
		}

		public ProjectWise.ReferenceModel.Properties[] Select(DocumentId document)
		{
			return Select(document, -1);
		}
	}
}

namespace ProjectWise
{
    /// <summary>
    /// Properties.Document in the EnvAttr namespace fills this as input to DocumentId.GuidsFromIds.
    /// </summary>
    internal struct DocItem
    {
        public int ProjectId;
        public int DocumentId;
    }
}
