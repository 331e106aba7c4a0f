namespace Bentley.REST.Yarc.Interfaces.Contracts
{
    using System.Collections.Generic;
    using Bentley.REST.Yarc.Constants;
    using Newtonsoft.Json;

    /// <summary>
    /// For outputting data to Wsg (Web API) contracts (JSON formatted instructions).
    /// </summary>
    internal interface IWsgContractWriter
    {
        /// <summary>
        /// Gets or sets a value indicating whether the new change state metadata includes the instance id.
        /// </summary>
        bool NewChangeStateIncludesInstanceId { get; set; }

        /// <summary>
        /// Writes the instance change state with any applicable changed properties or relationships.
        /// </summary>
        /// <typeparam name="TObject">The type of the t object.</typeparam>
        /// <param name="registry">The registry.</param>
        /// <param name="writer">The writer.</param>
        /// <param name="entity">The entity.</param>
        /// <param name="changeState">State of the change.</param>
        void WriteInstanceChangeState<TObject>(
            ITypeRegistry registry, JsonWriter writer, TObject entity, ChangeState changeState)
            where TObject : IWsgRepositoryEntity, new();

        /// <summary>
        /// Writes the specified query options.
        /// </summary>
        /// <param name="writer">The writer.</param>
        /// <param name="requestOptions">The request options.</param>
        void WriteRequestOptions(JsonWriter writer, Dictionary<string, string> requestOptions);
    }
}
