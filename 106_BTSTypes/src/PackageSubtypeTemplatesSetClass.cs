/*
 * Creates and deletes PackageSubtypeTemplatesSet records owned by a PackageSubtype. Each method
 * builds a PackageSubtypeTemplatesSet whose PackageSubtype carries the owner link, pairs it with a
 * selector naming the owner fields, and passes both to the inherited OwnedClass Create or to
 * m_client.
 */
using System;
using WSGSharp;
using BRIRIBEX.Model.Enum;
using System.Linq.Expressions;

namespace BTSTypes
{
	/// <summary>
	/// Templates set of a BTS package subtype
	/// </summary>
	public class PackageSubtypeTemplatesSetClass : OwnedClass<PackageSubtypeTemplatesSet>, 
		IPackageSubtypeTemplatesSetClass
	{		
		public PackageSubtypeTemplatesSetClass(Client client, string className) : base(client, className)
		{
		}
		
		public PackageSubtypeTemplatesSet Create(string repositoryId, string name, PackageItemAttributeTemplatesSetType type, Guid subtypeId, string authenticationToken = null)
		{
			// Only subtypeId is set on the nested PackageSubtype, and the selector lists
			// PackageSubtype, Type and Name.
			return base.Create(repositoryId, new PackageSubtypeTemplatesSet() { Name = name, Type = type, PackageSubtype = new PackageSubtype() { Id = subtypeId } }, x => new { PackageSubtype = x.PackageSubtype, Type = x.Type, Name = x.Name }, authenticationToken);
		}
		
		public override void Delete(string repositoryId, Guid id, string authenticationToken = null)
		{
			// The owner is selected as x.PackageSubtype.Id, so the object is built with a nested
			// PackageSubtype for that selector path to pass through.
			m_client.Delete<PackageSubtypeTemplatesSet>(id.ToString(), new PackageSubtypeTemplatesSet() { PackageSubtype = new PackageSubtype() { Id = Guid.Empty } }, x => x.PackageSubtype.Id, repositoryId, authenticationToken);
		}

		public override IDeleteRequestMessage<PackageSubtypeTemplatesSet> DeleteRequest(string repositoryId, Guid id)
		{
			// The second type argument, Guid, matches the type produced by the selector
			// x.PackageSubtype.Id.
			return m_client.DeleteRequest<PackageSubtypeTemplatesSet, Guid>(id.ToString(), new PackageSubtypeTemplatesSet() { PackageSubtype = new PackageSubtype() { Id = Guid.Empty } }, x => x.PackageSubtype.Id, repositoryId);
		}
		protected override void AddOwnerUpdateExpression(Guid id, IExpressionBuilder<PackageSubtypeTemplatesSet> exprBuilder)
		{
			var relatedObj = new PackageSubtypeTemplatesSet() { PackageSubtype = new PackageSubtype() { Id = Guid.Empty } };
			// Unlike Delete and DeleteRequest, this owner expression selects the whole
			// PackageSubtype rather than its Id.
			exprBuilder.Add(relatedObj, x => x.PackageSubtype);
		}
	}
}
