/*
 * Creates and deletes OutgoingPackageItemAttribute records through the client, tying each
 * attribute to a package item and an attribute template by their ids. Every create path builds a
 * new attribute whose two relations are stub objects holding only an Id. It then passes a selector
 * that names the template, Value and item as the properties to write. The plain overloads call the
 * base Create, while the Request overloads return the message from m_client.CreateRequest. The
 * generic overloads route the value through SetValue<T>, so it is stored as invariant-culture
 * text; the string overloads store it exactly as given.
 */
using BRIRIBEX.Model.Enum;
using System;
using System.Linq.Expressions;
using WSGSharp;

namespace BTSTypes
{
    public class OutgoingPackageItemAttributeClass : OwnedClass<OutgoingPackageItemAttribute>, IOutgoingPackageItemAttributeClass
    {
        public OutgoingPackageItemAttributeClass(Client client, string className) : base(client, className)
        { }

        /// <summary>
        /// The string is stored as given, with no comparison against the template's DataType, and
        /// the result of the base Create is returned.
        /// </summary>
        public OutgoingPackageItemAttribute Create(string repositoryId, string value, Guid packageItemAttributeTemplateId, Guid packageItemId, string authenticationToken = null)
        {
            var item = new OutgoingPackageItemAttribute()
            {
                PackageItemAttributeTemplate = new OutgoingPackageItemAttributeTemplate() { Id = packageItemAttributeTemplateId },
                OutgoingPackageItem = new OutgoingPackageItem() { Id = packageItemId },
                Value = value,
            };

            // In every overload the selector names the template member
            // OutgoingPackageItemAttributeTemplate rather than using the property name
            // PackageItemAttributeTemplate.
            return Create(repositoryId, item, x => new { OutgoingPackageItemAttributeTemplate = x.PackageItemAttributeTemplate, x.Value, x.OutgoingPackageItem }, authenticationToken);
        }

        /// <summary>
        /// Builds the same item as the string Create, but returns the request message from
        /// m_client.CreateRequest, where repositoryId is the last argument.
        /// </summary>
        public ICreateRequestMessage<OutgoingPackageItemAttribute> CreateRequest(string repositoryId, string value, Guid packageItemAttributeTemplateId, Guid packageItemId)
        {
            var item = new OutgoingPackageItemAttribute()
            {
                PackageItemAttributeTemplate = new OutgoingPackageItemAttributeTemplate() { Id = packageItemAttributeTemplateId },
                OutgoingPackageItem = new OutgoingPackageItem() { Id = packageItemId },
                Value = value,
            };

            return m_client.CreateRequest(item, x => new { OutgoingPackageItemAttributeTemplate = x.PackageItemAttributeTemplate, x.Value, x.OutgoingPackageItem }, repositoryId);
        }

        public OutgoingPackageItemAttribute Create<T>(string repositoryId, T value, Guid packageItemAttributeTemplateId, Guid packageItemId, string authenticationToken = null)
        {
            var item = new OutgoingPackageItemAttribute()
            {
                PackageItemAttributeTemplate = new OutgoingPackageItemAttributeTemplate() { Id = packageItemAttributeTemplateId },
                OutgoingPackageItem = new OutgoingPackageItem() { Id = packageItemId },
            };
            // SetValue<T> throws ArgumentException before any client call when T is not string,
            // int, double, bool or DateTime, or an object holding one of those.
            item.SetValue<T>(value);

            return Create(repositoryId, item, x => new { OutgoingPackageItemAttributeTemplate = x.PackageItemAttributeTemplate, x.Value, x.OutgoingPackageItem }, authenticationToken);
        }

        public ICreateRequestMessage<OutgoingPackageItemAttribute> CreateRequest<T>(string repositoryId, T value, Guid packageItemAttributeTemplateId, Guid packageItemId)
        {
            var item = new OutgoingPackageItemAttribute()
            {
                PackageItemAttributeTemplate = new OutgoingPackageItemAttributeTemplate() { Id = packageItemAttributeTemplateId },
                OutgoingPackageItem = new OutgoingPackageItem() { Id = packageItemId },
            };
            // The conversion runs here as well, so an unsupported T fails before a request message
            // exists.
            item.SetValue<T>(value);

            return m_client.CreateRequest(item, x => new { OutgoingPackageItemAttributeTemplate = x.PackageItemAttributeTemplate, x.Value, x.OutgoingPackageItem }, repositoryId);
        }

        /// <summary>
        /// Deletes by id, passing the client a sample attribute whose item relation holds
        /// Guid.Empty, together with a selector for that item id.
        /// </summary>
        public override void Delete(string repositoryId, Guid id, string authenticationToken = null)
        {
            m_client.Delete(id.ToString(), new OutgoingPackageItemAttribute() { OutgoingPackageItem = new OutgoingPackageItem() { Id = Guid.Empty } }, x => x.OutgoingPackageItem.Id, repositoryId, authenticationToken);
        }

        public override IDeleteRequestMessage<OutgoingPackageItemAttribute> DeleteRequest(string repositoryId, Guid id)
        {
            // Uses the same sample and selector as Delete so that the two stay consistent.
            return m_client.DeleteRequest(id.ToString(), new OutgoingPackageItemAttribute() { OutgoingPackageItem = new OutgoingPackageItem() { Id = Guid.Empty } }, x => x.OutgoingPackageItem.Id, repositoryId);
        }

        /// <summary>
        /// Adds the OutgoingPackageItem relation of a sample attribute, whose item Id is
        /// Guid.Empty, to exprBuilder.
        /// </summary>
        protected override void AddOwnerUpdateExpression(Guid id, IExpressionBuilder<OutgoingPackageItemAttribute> exprBuilder)
        {
            var t = new OutgoingPackageItemAttribute() { OutgoingPackageItem = new OutgoingPackageItem() { Id = Guid.Empty } };
            exprBuilder.Add(t, x => x.OutgoingPackageItem);
        }
    }
}
