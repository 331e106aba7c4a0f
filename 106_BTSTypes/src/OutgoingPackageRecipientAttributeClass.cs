/*
 * Creates and deletes attributes owned by an outgoing package recipient. Each create builds a new
 * attribute holding a stub recipient with only an Id. It then calls the base Create with a
 * selector for the recipient, Name, DataType and Value. Deletion and the owner-update hook follow
 * the same pattern as OutgoingPackageItemAttributeClass, using the recipient relation instead of
 * the package item.
 */
using System;
using System.Linq.Expressions;
using BRIRIBEX.Model.Enum;
using WSGSharp;

namespace BTSTypes
{
    public class OutgoingPackageRecipientAttributeClass : OwnedClass<OutgoingPackageRecipientAttribute>, IOutgoingPackageRecipientAttributeClass
    {
        public OutgoingPackageRecipientAttributeClass(Client client, string className) : base(client, className)
        { }

        /// <summary>
        /// DataType and Value come from separate arguments and are sent as given, without any check
        /// that the text suits the type.
        /// </summary>
        public OutgoingPackageRecipientAttribute Create(string repositoryId, string name, AttributeDataType dataType, string value, Guid outgoingPackageRecipientId, string authenticationToken = null)
        {
            var item = new OutgoingPackageRecipientAttribute()
            {
                PackageRecipient = new OutgoingPackageRecipient() { Id = outgoingPackageRecipientId },
                Name = name,
                DataType = dataType,
                Value = value,
            };

            return Create(repositoryId, item, x => new { x.PackageRecipient, x.Name, x.DataType, x.Value }, authenticationToken);
        }

        /// <summary>
        /// Value is assigned through the SetValue inherited from Attribute. DataType is not
        /// assigned here, so the selector sends whatever DataType holds after that call.
        /// </summary>
        public OutgoingPackageRecipientAttribute Create<T>(string repositoryId, string name, T value, Guid outgoingPackageRecipientId, string authenticationToken = null)
        {
            var item = new OutgoingPackageRecipientAttribute()
            {
                PackageRecipient = new OutgoingPackageRecipient() { Id = outgoingPackageRecipientId },
                Name = name,
            };
            item.SetValue(value);

            return Create(repositoryId, item, x => new { x.PackageRecipient, x.Name, x.DataType, x.Value }, authenticationToken);
        }

        public override void Delete(string repositoryId, Guid id, string authenticationToken = null)
        {
            // Passes the id as a string, together with a sample whose recipient Id is Guid.Empty
            // and a selector for that recipient id.
            m_client.Delete(id.ToString(), new OutgoingPackageRecipientAttribute() { PackageRecipient = new OutgoingPackageRecipient() { Id = Guid.Empty } }, x => x.PackageRecipient.Id, repositoryId, authenticationToken);
        }

        public override IDeleteRequestMessage<OutgoingPackageRecipientAttribute> DeleteRequest(string repositoryId, Guid id)
        {
            return m_client.DeleteRequest(id.ToString(), new OutgoingPackageRecipientAttribute() { PackageRecipient = new OutgoingPackageRecipient() { Id = Guid.Empty } }, x => x.PackageRecipient.Id, repositoryId);
        }

        /// <summary>
        /// Adds the PackageRecipient relation of a sample attribute to exprBuilder, just as the
        /// item attribute class does for its item.
        /// </summary>
        protected override void AddOwnerUpdateExpression(Guid id, IExpressionBuilder<OutgoingPackageRecipientAttribute> exprBuilder)
        {
            var t = new OutgoingPackageRecipientAttribute() { PackageRecipient = new OutgoingPackageRecipient() { Id = Guid.Empty } };
            exprBuilder.Add(t, x => x.PackageRecipient);
        }
    }
}
