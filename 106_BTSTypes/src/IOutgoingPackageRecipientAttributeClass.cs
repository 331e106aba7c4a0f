/*
 * Creates attributes on an outgoing package recipient from a string plus AttributeDataType or from
 * a generic value. Only direct calls are declared, and delete and update come from IOwnedClass.
 */
using BRIRIBEX.Model.Enum;
using System;
using WSGSharp;

namespace BTSTypes
{
    public interface IOutgoingPackageRecipientAttributeClass : IOwnedClass<OutgoingPackageRecipientAttribute>
    {
        OutgoingPackageRecipientAttribute Create(string repositoryId,
        	string name,
        	AttributeDataType dataType,
        	string value,
        	Guid outgoingPackageRecipientId,
            string authenticationToken = null);

        OutgoingPackageRecipientAttribute Create<T>(string repositoryId,
        	string name,
        	T value,
        	Guid outgoingPackageRecipientId,
            string authenticationToken = null);
    }
}
