namespace BTSTypes
{
    using System;
    using Newtonsoft.Json.Linq;
    using Newtonsoft.Json;
    using WSGSharp;
    using Bm = BRIRIBEX.Model.Enum;

    /// <summary>
    /// Represents an outgoing package attribute, that extends default model class with methods to
    /// manage state and create instances for specific repository.
    /// </summary>
    public interface IOutgoingPackageAttributeClass : IOwnedClass<OutgoingPackageAttribute>
    {
        /// <summary>
        /// Creates new outgoing package attribute instance.
        /// </summary>
        /// <param name="repositoryId">Repository identifier.</param>
        /// <param name="name">Outgoing package attribute name.</param>
        /// <param name="dataType">Outgoing package attribute data type.</param>
        /// <param name="value">Outgoing package attribute value (as string).</param>
        /// <param name="outgoingPackageId">Id of outgoing package, to which newly created outgoing package attribute
        ///  belongs to.</param>
        /// <param name="authenticationToken">Security token.</param>
        OutgoingPackageAttribute Create(string repositoryId, string name, Bm.AttributeDataType dataType, string value,
            Guid outgoingPackageId, string authenticationToken = null);

        /// <summary>
        /// Creates new outgoing package attribute instance.
        /// </summary>
        /// <param name="repositoryId">Repository identifier.</param>
        /// <param name="name">Outgoing package attribute name.</param>
        /// <param name="value">Outgoing package attribute value.</param>
        /// <param name="outgoingPackageId">Id of outgoing package, to which newly created outgoing package attribute
        ///  belongs to.</param>
        /// <param name="authenticationToken">Security token.</param>
        /// <typeparam name="T">Outgoing package attribute value data type.</typeparam>
        OutgoingPackageAttribute Create<T>(string repositoryId, string name, T value, Guid outgoingPackageId, string authenticationToken = null);
    }
}
