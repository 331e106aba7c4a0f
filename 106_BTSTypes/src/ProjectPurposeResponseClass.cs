/*
 * Creates and deletes project purpose response entries through the client that the owned-class
 * base holds. Each create path builds a ProjectPurposeResponse whose purpose and project carry the
 * given ids. It pairs that entry with a selection of name, type, purpose id and project id. Delete
 * and the owner update expression send the purpose id and project id pair, with both set to
 * Guid.Empty.
 */
using System;
using System.Linq.Expressions;

using Newtonsoft.Json;
using WSGSharp;
using BRIRIBEX.Model.Enum;

namespace BTSTypes
{
	public class ProjectPurposeResponseClass : OwnedClass< ProjectPurposeResponse >, IProjectPurposeResponseClass
	{
		public ProjectPurposeResponseClass( WSGSharp.Client client, string className ) : base( client, className )
		{
		}

		/// <summary>
		/// Created new ProjectResponse entry
		/// </summary>
		public ProjectPurposeResponse Create( string repositoryId, string Name, ResponseType Type, Guid projectPurposeId, Guid projectId, string authenticationToken = null )
		{
			// Only the Id of the purpose and of the project is filled in. The entry and its
			// selection are then passed to the four-argument Create along with the token.
			return Create( repositoryId, 
				new ProjectPurposeResponse
				{
					Name = Name,
					Type = Type,
					Purpose = new ProjectPurpose
					{
						Id = projectPurposeId,
						Project = new Project
						{
							Id = projectId
						}
					}
				}, 
				x => new { x.Name, x.Type, PurposeId = x.Purpose.Id, ProjectId = x.Purpose.Project.Id },
				authenticationToken );
		}

		/// <summary>
		/// The purpose object is used as given. The selection reads Purpose.Project.Id, so that
		/// project id comes from the purpose passed in.
		/// </summary>
		public ProjectPurposeResponse Create( string repositoryId, string name, ResponseType type, ProjectPurpose projectPurpose, string authenticationToken = null )
		{
			return Create( repositoryId, 
				new ProjectPurposeResponse
				{
					Name = name,
					Type = type,
					Purpose = projectPurpose
				}, 
				x => new { x.Name, x.Type, PurposeId = x.Purpose.Id, ProjectId = x.Purpose.Project.Id },
				authenticationToken );
		}

		/// <summary>
		/// Creates new ProjectResponse entry request asynchronously
		/// </summary>
		public ICreateRequestMessage< ProjectPurposeResponse > CreateRequest( string repositoryId, string Name, ResponseType Type, Guid projectPurposeId, Guid projectId )
		{
			// Uses the same entry and selection as the id-based Create, but returns the client's
			// create request message instead of the entry.
			return m_client.CreateRequest( new ProjectPurposeResponse
				{
					Name = Name,
					Type = Type,
					Purpose = new ProjectPurpose
					{
						Id = projectPurposeId,
						Project = new Project
						{
							Id = projectId
						}
					}
				}, 
				x => new { x.Name, x.Type, PurposeId = x.Purpose.Id, ProjectId = x.Purpose.Project.Id },
				repositoryId, true );
		}

		public override void Delete( string repositoryId, Guid id, string authenticationToken = null )
		{
			// Sends the entry id as a string, with an entry whose purpose and project ids are
			// Guid.Empty, selected by those two ids.
			m_client.Delete< ProjectPurposeResponse >( id.ToString(), new ProjectPurposeResponse { Purpose = new ProjectPurpose { Id = Guid.Empty, Project = new Project { Id = Guid.Empty } } }, x => new { PurposeId = x.Purpose.Id, ProjectId = x.Purpose.Project.Id }, repositoryId, authenticationToken );
		}

		public override IDeleteRequestMessage<ProjectPurposeResponse> DeleteRequest( string repositoryId, Guid id )
		{
			// Uses the same arguments as Delete, but returns the client's delete request message
			// with dynamic as its second type argument.
			return m_client.DeleteRequest< ProjectPurposeResponse, dynamic >( id.ToString(), new ProjectPurposeResponse { Purpose = new ProjectPurpose { Id = Guid.Empty, Project = new Project { Id = Guid.Empty } } }, x => new { PurposeId = x.Purpose.Id, ProjectId = x.Purpose.Project.Id }, repositoryId );
		}
			
		protected override void AddOwnerUpdateExpression( Guid id, IExpressionBuilder<ProjectPurposeResponse> exprBuilder )
		{
			// Adds the same Guid.Empty purpose and project id pair to the update expression
			// builder.
			exprBuilder.Add( new ProjectPurposeResponse { Purpose = new ProjectPurpose { Id = Guid.Empty, Project = new Project { Id = Guid.Empty } } }, x => new { PurposeId = x.Purpose.Id, ProjectId = x.Purpose.Project.Id } );
		}
	}
}
