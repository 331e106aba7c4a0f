namespace ProjectWise
{
	using System;
	using System.Collections.Generic;

	/// <summary>
	/// Datasource documents utilities and accessors.
	/// </summary>
	public partial class Documents
	{
		private readonly Datasource Datasource;
		private ReferenceModels _ReferenceModels;
		private References _References;

		/// <summary>
		/// ReferenceModels class.
		/// </summary>
		public ReferenceModels ReferenceModels
		{
			get
			{
				return _ReferenceModels;
			}
			private set
			{
				_ReferenceModels = value;
			}
		}

		/// <summary>
		/// References class.
		/// </summary>
		public References References
		{
			get
			{
				return _References;
			}
			private set
			{
				_References = value;
			}
		}

		/// <summary>
		/// Initializes a new instance of the Documents class.
		/// </summary>
		/// <param name="datasource">
		/// Datasource to bind to.
		/// </param>
		internal Documents(Datasource datasource)
		{
			this.Datasource = datasource;
			this._ReferenceModels = new ReferenceModels(datasource);
			this._References = new References(datasource);
		}

		#region SELECT

		/// <summary>
		/// Selects a document's information.
		/// </summary>
		/// <param name="document">
		/// Global id of the document to select the information about.
		/// </param>
		public Document.Properties Select(DocumentId document)
		{
			using(ActiveDatasourceSwitch s = new ActiveDatasourceSwitch(Datasource.Handle))
			{
				Document.Buffer buf = new Document.Buffer(document);
				return buf.Length == 1 ? new Document.Properties(buf, 0) : null;
			}
		}

		/// <summary>
		/// Selects childs documents of a given project.
		/// </summary>
		public Document.Properties[] Select(
			ProjectId parent,
			String docFileName,
			String docName,
			String docDesc,
			String docVersion)
		{
			using(ActiveDatasourceSwitch s = new ActiveDatasourceSwitch(Datasource.Handle))
			{
				var buf = new Document.Buffer(
						parent,
						docFileName,
						docName,
						docDesc,
						docVersion);

				Document.Properties[] descrs =
					new Document.Properties[buf.Length];

				for (UInt32 i = 0 ; i < buf.Length ; ++i)
					descrs[i] = new Document.Properties(buf, i);
				return descrs;
			}
		}
		#endregion // Select

		#region DOWNLOAD

		public string Download(
			DocumentId doc,
			FetchFlags flags,
			string fetchDir,
			object operationContext)
		{
			return this.DownloadInternal(
				doc,
				null,
				flags,
				fetchDir,
				operationContext);
		}

		public string Download(
			DocumentId doc,
			out IEnumerable<CheckOutLocation.Properties> locations,
			FetchFlags flags,
			string fetchDir,
			object operationContext)
		{
			List<CheckOutLocation.Properties> locs =
				new List<CheckOutLocation.Properties>();

			string result = this.DownloadInternal(
				doc,
				locs,
				flags,
				fetchDir,
				operationContext);

			locations = locs;
			return result;
		}
	
		#endregion //DOWNLOAD

		#region MOVERENAME

		/// <summary>
		/// Renames a document.
		/// </summary>
		public void MoveRename(
			DocumentId sourceDoc,
			DocumentId targetDoc,
			String docFileName,
			String docName,
			String docDesc,
			String workDir,
			CopyFlags flags)
		{
			MoveRename(
				sourceDoc,
				null,
				targetDoc,
				workDir,
				docFileName,
				docName,
				docDesc,
				flags);
		}

		/// <summary>
		/// Moves a document to new project.
		/// </summary>
		public void MoveRename(
			DocumentId sourceDoc,
			ProjectId targetProj,
			String docFileName,
			String docName,
			String docDesc,
			String workDir,
			CopyFlags flags)
		{
			MoveRename(
				sourceDoc,
				targetProj,
				null,
				workDir,
				docFileName,
				docName,
				docDesc,
				flags);
		}
		#endregion // MOVERENAME
	} // class Documents
}
