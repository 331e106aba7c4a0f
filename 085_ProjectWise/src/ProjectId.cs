namespace ProjectWise
{
	using System.Linq;
	
	/// <summary>
	/// Represents an PW project id.
	/// </summary>
	public sealed partial class ProjectId : ObjectId
	{
		private int? IntId;

		/// <summary>
		/// Initializes a new instance of the ProjectId class.
		/// </summary>
		/// <param name="globalId">Global identifier of the project.
		/// </param>
		public ProjectId(System.Guid globalId)
			: base(globalId)
		{
		}

		/// <summary>
		/// Initializes a new instance of the ProjectId class for project
		/// who's integer identifier is known already.
		/// </summary>
		internal ProjectId(int projectId, System.Guid globalId)
			: base(globalId)
		{
			this.IntId = projectId;
		}

		/// <summary>
		/// Retrieves integer project-id valid in a given datasource.
		/// </summary>
		/// <param name="ds">
		/// Datasource to query.
		/// </param>
		/// <returns>
		/// Local to datasource int value of this.GlobalId.
		/// </returns>
		internal int GetLocalId(Datasource ds)
		{
			if (!this.IntId.HasValue)
				this.IntId =
					IdsFromGuids(ds, new System.Guid[] { PersistentId })[0];

			return this.IntId.Value;
		}

		/// <summary>
		/// Provides access to private member PersistentId of
		/// ObjectId class.
		/// </summary>
		internal static System.Guid GetPersistentId(ProjectId o)
		{
			return o.PersistentId;
		}

		/// <summary>
		/// Gets a value indicating if internal project-id is known.
		/// </summary>
		internal bool HasIntIdValue
		{
			get
			{
				return this.IntId.HasValue;
			}
		}

		/// <summary>
		/// Resolves project-ids of given objects to valid in the given
		/// datasource.
		/// </summary>
		/// <param name="ds">
		/// Datasource to resolve the ids in.
		/// </param>
		/// <param name="objects">
		/// Objects to resolve ids of.
		/// </param>
		internal static void PrepareIds(
			Datasource ds,
			ProjectId[] objects)
		{
			// Idea is to compact array of guids and pass it to
			// IdsFromGuids.

			ProjectId[] unresolvedIds =
				objects.Where(Module1.HasNoIntId).ToArray();
				
			int[] ids = IdsFromGuids(
				ds,
				unresolvedIds
				.Select(GetPersistentId)
				.ToArray()
			);

			for (int i = 0 ; i < ids.Length ; ++i)
				unresolvedIds[i].IntId = ids[i];
		}
	}
	
	/// <summary>
	/// Datasource projects utilities and accessors.
	/// </summary>
	public partial class Projects
	{
		internal readonly Datasource ds;
		
		/// <summary>
		/// Initializes a new instance of the Projects class.
		/// </summary>
		/// <param name="datasource">
		/// Datasource to bind to.
		/// </param>
		internal Projects(Datasource datasource)
		{
			this.ds = datasource;
		}

		/// <summary>
		/// Retrieves integer project-id valid in this.ds datasource.
		/// </summary>
		/// <param name="p">
		/// Project id to get the integer value of in this.ds
		/// datasource.
		/// </param>
		/// <returns>
		/// Local to datasource int value of p.GlobalId.
		/// </returns>
		public int GetLocalId(ProjectId p)
		{
			return p.GetLocalId(ds);
		}

		public ProjectId MakeFromLocalId(int localId)
		{
			return new ProjectId(
				localId,
				ProjectId.GuidsFromIds(
					ds,
					new ProjectWise.DocItem[] { new ProjectWise.DocItem{ ProjectId = localId } }
				)[0]
			);
		}

		public Project.Properties Select(ProjectId proj)
		{
			using(ActiveDatasourceSwitch s = new ActiveDatasourceSwitch(ds.Handle))
			{
				var buf = new Project.Buffer(proj.PersistentId);
				return buf.Length == 1 ? new Project.Properties(buf, 0) : null;
			}
		}

		public Project.Properties[] SelectChilds(
			ProjectId parent,
			string name,
			bool recursive)
		{
			Project.Buffer buf =
				parent != null
				? parent.HasIntIdValue
					? new Project.Buffer(
						ds,
						parent.GetLocalId(ds),
						name,
						recursive)
					: new Project.Buffer(
						ds,
						parent.PersistentId,
						name,
						recursive)
				: new Project.Buffer(ds, 0, name, recursive);

			Project.Properties[] info = new Project.Properties[buf.Length];

			for (uint i = 0 ; i < buf.Length ; ++i)
				info[i] = new Project.Properties(buf, i);
		
			return info;
		}
	}
}
