/*
 * Creates and deletes attributes of a project item template. Each method builds a
 * ProjectPackageItemAttributeTemplateAttribute whose owner chain runs from the attribute to a
 * ProjectSetItemAttributeTemplate, then a ProjectPackageItemAttributeTemplatesSet, then a Project.
 * It pairs that object with a selector that flattens the chain into TemplateId, SetId and
 * ProjectId. Create and Create<T> pass the pair to the inherited OwnedClass Create, while
 * CreateRequest, Delete and DeleteRequest call m_client directly, and AddOwnerUpdateExpression
 * gives the same three keys to the expression builder. The chain objects and the selector paths
 * match in all six methods, so any change to the owner structure must be made in every one of
 * them.
 */
using System;
using WSGSharp;
using BRIRIBEX.Model.Enum;
using System.Linq.Expressions;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BTSTypes
{
	/// <summary>
	/// Details of Attributes of BTS template Item
	/// </summary>
	public class ProjectPackageItemAttributeTemplateAttributeClass : OwnedClass<ProjectPackageItemAttributeTemplateAttribute>, 
		IProjectPackageItemAttributeTemplateAttributeClass
	{		
		public ProjectPackageItemAttributeTemplateAttributeClass(Client client, string className) : base(client, className)
		{
		}
		
		public ProjectPackageItemAttributeTemplateAttribute Create(string repositoryId, string name, AttributeDataType dataType, string value, Guid templateId, Guid setId, Guid projectId, string authenticationToken = null)
		{
			// The owner ids come in the order templateId, setId, projectId, and all three are
			// Guid, so swapped arguments still compile and land under the wrong key. For example,
			// templateId T, setId S and projectId P give a selector result of Name, DataType,
			// Value, TemplateId = T, SetId = S, ProjectId = P.
			return base.Create(repositoryId, new ProjectPackageItemAttributeTemplateAttribute() { ProjectSetItemAttributeTemplate = new ProjectSetItemAttributeTemplate() { Id = templateId, PackageItemAttributeTemplatesSet = new ProjectPackageItemAttributeTemplatesSet() { Id = setId, Project = new Project() { Id = projectId } } }, Name = name, DataType = dataType, Value = value }, x => new { Name = x.Name, DataType = x.DataType, Value = x.Value ,TemplateId = x.ProjectSetItemAttributeTemplate.Id, SetId = x.ProjectSetItemAttributeTemplate.PackageItemAttributeTemplatesSet.Id, ProjectId = x.ProjectSetItemAttributeTemplate.PackageItemAttributeTemplatesSet.Project.Id }, authenticationToken);
		}

		public ICreateRequestMessage<ProjectPackageItemAttributeTemplateAttribute> CreateRequest(string repositoryId, string name, AttributeDataType dataType, string value, Guid templateId, Guid setId, Guid projectId)
		{
			// Builds the same object and selector as the non-generic Create, but calls
			// m_client.CreateRequest and returns its ICreateRequestMessage, and it takes no
			// authentication token.
			return m_client.CreateRequest(new ProjectPackageItemAttributeTemplateAttribute() { ProjectSetItemAttributeTemplate = new ProjectSetItemAttributeTemplate() { Id = templateId, PackageItemAttributeTemplatesSet = new ProjectPackageItemAttributeTemplatesSet() { Id = setId, Project = new Project() { Id = projectId } } }, Name = name, DataType = dataType, Value = value }, x => new { Name = x.Name, DataType = x.DataType, Value = x.Value, TemplateId = x.ProjectSetItemAttributeTemplate.Id, SetId = x.ProjectSetItemAttributeTemplate.PackageItemAttributeTemplatesSet.Id, ProjectId = x.ProjectSetItemAttributeTemplate.PackageItemAttributeTemplatesSet.Project.Id }, repositoryId);
		}

		public ProjectPackageItemAttributeTemplateAttribute Create<T>(string repositoryId, string name, T value, Guid templateId, Guid setId, Guid projectId, string authenticationToken = null)
		{
			// The initializer sets neither DataType nor Value, so whatever SetValue leaves in
			// those two properties is what the selector reads.
			var obj = new ProjectPackageItemAttributeTemplateAttribute() { ProjectSetItemAttributeTemplate = new ProjectSetItemAttributeTemplate() { Id = templateId, PackageItemAttributeTemplatesSet = new ProjectPackageItemAttributeTemplatesSet() { Id = setId, Project = new Project() { Id = projectId } } }, Name = name };
			obj.SetValue(value);
			// Uses the same selector as the non-generic Create, so both overloads give base.Create
			// the same list of fields.
			return base.Create(repositoryId, obj, x => new { Name = x.Name, DataType = x.DataType, Value = x.Value, TemplateId = x.ProjectSetItemAttributeTemplate.Id, SetId = x.ProjectSetItemAttributeTemplate.PackageItemAttributeTemplatesSet.Id, ProjectId = x.ProjectSetItemAttributeTemplate.PackageItemAttributeTemplatesSet.Project.Id }, authenticationToken);
		}
		public override void Delete(string repositoryId, Guid id, string authenticationToken = null)
		{
			// Unlike the create paths, the selector lists only the three owner keys; the chain
			// objects are built with Guid.Empty ids, and the attribute itself is named by id as a
			// string.
			m_client.Delete(id.ToString(), new ProjectPackageItemAttributeTemplateAttribute() { ProjectSetItemAttributeTemplate = new ProjectSetItemAttributeTemplate() { Id = Guid.Empty, PackageItemAttributeTemplatesSet = new ProjectPackageItemAttributeTemplatesSet() { Id = Guid.Empty, Project = new Project() { Id = Guid.Empty } } } }, x => new { TemplateId = x.ProjectSetItemAttributeTemplate.Id, SetId = x.ProjectSetItemAttributeTemplate.PackageItemAttributeTemplatesSet.Id, ProjectId = x.ProjectSetItemAttributeTemplate.PackageItemAttributeTemplatesSet.Project.Id }, repositoryId, authenticationToken);
		}

		public override IDeleteRequestMessage<ProjectPackageItemAttributeTemplateAttribute> DeleteRequest(string repositoryId, Guid id)
		{
			// Uses the same object and selector as Delete, but returns the IDeleteRequestMessage
			// from m_client.DeleteRequest and takes no authentication token.
			return m_client.DeleteRequest(id.ToString(), new ProjectPackageItemAttributeTemplateAttribute() { ProjectSetItemAttributeTemplate = new ProjectSetItemAttributeTemplate() { Id = Guid.Empty, PackageItemAttributeTemplatesSet = new ProjectPackageItemAttributeTemplatesSet() { Id = Guid.Empty, Project = new Project() { Id = Guid.Empty } } } }, x => new { TemplateId = x.ProjectSetItemAttributeTemplate.Id, SetId = x.ProjectSetItemAttributeTemplate.PackageItemAttributeTemplatesSet.Id, ProjectId = x.ProjectSetItemAttributeTemplate.PackageItemAttributeTemplatesSet.Project.Id }, repositoryId);
		}

		protected override void AddOwnerUpdateExpression(Guid id, IExpressionBuilder<ProjectPackageItemAttributeTemplateAttribute> exprBuilder)
		{
			var relatedObj = new ProjectPackageItemAttributeTemplateAttribute() { ProjectSetItemAttributeTemplate = new ProjectSetItemAttributeTemplate() { Id = Guid.Empty, PackageItemAttributeTemplatesSet = new ProjectPackageItemAttributeTemplatesSet() { Id = Guid.Empty, Project = new Project() { Id = Guid.Empty } } } };
			// Selects the three owner keys as Delete does, whereas the subtype templates set class
			// adds its whole PackageSubtype object instead.
			exprBuilder.Add(relatedObj, x => new { TemplateId = x.ProjectSetItemAttributeTemplate.Id, SetId = x.ProjectSetItemAttributeTemplate.PackageItemAttributeTemplatesSet.Id, ProjectId = x.ProjectSetItemAttributeTemplate.PackageItemAttributeTemplatesSet.Project.Id });
		}
	}
}
