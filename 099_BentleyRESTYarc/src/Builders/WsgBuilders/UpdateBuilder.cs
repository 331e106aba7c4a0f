/*
 * Builds a POST request that modifies an existing entity, addressed by its instance id in the URL.
 * The body carries the instance with changeState modified and, when set, the request options. The
 * response is read as a changeset. UpdateRelationships hands the same targetter and id on to a
 * relationship update.
 */
using System.Collections.Generic;
using System.Net.Http;
using System.Text;
using Bentley.REST.Yarc.Constants;
using Bentley.REST.Yarc.Contracts;
using Bentley.REST.Yarc.Converters;
using Bentley.REST.Yarc.Helpers;
using Bentley.REST.Yarc.Interfaces;
using Bentley.REST.Yarc.Interfaces.Builders;
using Bentley.REST.Yarc.Interfaces.Contracts;
using Newtonsoft.Json;

namespace Bentley.REST.Yarc.Builders.WsgBuilders
{
    internal class UpdateBuilder<TRepoEntity> : WsgRequestBuilder<TRepoEntity>, IUpdateBuilder<TRepoEntity> where TRepoEntity : IWsgRepositoryEntity, new()
    {
        public Dictionary<string, string> RequestOptions { get; set; }

        public override HttpMethod RequestMethod { get; } = HttpMethod.Post;

        private readonly IWsgContractWriter _contractWriter;

        private readonly TRepoEntity m_entity;

        public UpdateBuilder(WsgRepositoryContext context, string id) : base(context)
        {
            // An entity made from just an id has every property at its default. Null-valued
            // properties are left out of the body, so only non-null values, such as those of
            // value-type properties, are still written.
            m_entity = new TRepoEntity {InstanceId = id};
            Converter.ExpectChangeset();
            UrlTargetter.TargetEntityId = m_entity.InstanceId;
            _contractWriter = new WsgContractWriter();

        }

        public UpdateBuilder(WsgRepositoryContext context, TRepoEntity updateEntity) : base(context)
        {
            m_entity = updateEntity;
            Converter.ExpectChangeset();
            UrlTargetter.TargetEntityId = updateEntity.InstanceId;
            _contractWriter = new WsgContractWriter();
        }


        public override string GenerateRequestBody()
        {
            var bodyString = new StringBuilder();
            using (var writer = new JsonTextWriter(new System.IO.StringWriter(bodyString)))
            {
                writer.WriteStartObject();
                // Modified state makes the writer require a non-empty instance id, so an entity
                // without one throws RepositoryException here.
                _contractWriter.WriteInstanceChangeState(Registry, writer, m_entity, ChangeState.Modified);
                if (RequestOptions != null)
                {
                    _contractWriter.WriteRequestOptions(writer, RequestOptions);
                }
                writer.WriteEndObject();
            }

            return bodyString.ToString();
        }

        public IUpdateRelationshipBuilder<TRepoEntity> UpdateRelationships()
        {
            // The current RequestOptions reference is copied, so a dictionary assigned to this
            // builder afterwards is not seen by the relationship builder.
            return new UpdateRelationshipBuilder<TRepoEntity>(Context, UrlTargetter, m_entity.InstanceId) {RequestOptions = RequestOptions};
        }
    }
}
