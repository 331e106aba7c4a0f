/*
 * Creates and deletes OwnerAttribute records that belong to an Owner, through the WSGSharp client
 * held by the base class. Both Create overloads build an attribute that references its owner by id
 * only, then call the inherited Create with a selector of the fields to send. The generic overload
 * lets SetValue store the typed value first. Delete, DeleteRequest and the owner update hook each
 * pass a placeholder whose Owner.Id is Guid.Empty, along with an expression naming the Owner
 * member.
 */
using System;
using WSGSharp;
using Newtonsoft.Json;
using BRIRIBEX.Model.Enum;
using System.Linq.Expressions;

namespace BTSTypes
{
    public class OwnerAttributeClass: OwnedClass<OwnerAttribute>
    {
        public OwnerAttributeClass(WSGSharp.Client client, string className) : base(client, className)
        {
        }
        // Creation methods
        public OwnerAttribute Create(
            string repositoryId,
            string name,
            AttributeDataType dataType,
            string value,
            Guid ownerId,
            string authenticationToken = null)
        {
            // The Owner holds only its Id, and the selector sends that reference plus the name,
            // the data type and the string value.
            return Create(repositoryId,
                new OwnerAttribute { Owner = new Owner { Id = ownerId }, Name = name, DataType = dataType, Value = value },
                x => new { x.Owner, x.Name, x.DataType, x.Value },
                authenticationToken);
        }

        public OwnerAttribute Create<T>(
            string repositoryId,
            string name,
            T value,
            Guid ownerId,
            string authenticationToken = null)
        {
            var ownerAttribute = new OwnerAttribute { Owner = new Owner { Id = ownerId }, Name = name };
            // DataType is not set in the initializer but is still sent, so it carries whatever
            // SetValue leaves there.
            ownerAttribute.SetValue(value);

            return Create(repositoryId,
                ownerAttribute,
                x => new { x.Owner, x.Name, x.DataType, x.Value },
                authenticationToken);
        }
        
        public override void Delete(string repositoryId, Guid id, string authenticationToken = null)
        {
            // The record is identified by id.ToString(), and the placeholder and the Owner.Id
            // expression are passed alongside it.
            m_client.Delete(
                id.ToString(),
                new OwnerAttribute { Owner = new Owner { Id = Guid.Empty } },
                x => x.Owner.Id,
                repositoryId,
                authenticationToken);
        }

        public override IDeleteRequestMessage<OwnerAttribute> DeleteRequest(string repositoryId, Guid id)
        {
            return m_client.DeleteRequest(
                id.ToString(),
                new OwnerAttribute { Owner = new Owner { Id = Guid.Empty } },
                x => x.Owner.Id,
                repositoryId);
        }

        protected override void AddOwnerUpdateExpression(Guid id, IExpressionBuilder<OwnerAttribute> exprBuilder)
        {
            var placeholder = new OwnerAttribute { Owner = new Owner { Id = Guid.Empty } };

            // Adds the Owner member to the update expression, paired with a placeholder whose
            // owner id is empty.
            exprBuilder.Add(placeholder, x => x.Owner);
        }
    }
}
