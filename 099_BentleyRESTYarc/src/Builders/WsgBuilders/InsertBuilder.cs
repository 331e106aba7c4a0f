/*
 * Builds a POST request that creates one entity. The body is a JSON object with an instance entry
 * whose changeState is new, followed by a requestOptions entry only when options were set. The
 * response is read as a changeset.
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
    internal class InsertBuilder<TRepoEntity> : WsgRequestBuilder<TRepoEntity>, IInsertBuilder<TRepoEntity> where TRepoEntity : IWsgRepositoryEntity, new()
    {
        private readonly TRepoEntity m_entity;
        private readonly IWsgContractWriter _contractWriter;
        public override HttpMethod RequestMethod { get; } = HttpMethod.Post;


        public InsertBuilder(WsgRepositoryContext context, TRepoEntity entity, bool includeInstanceId) : base(context)
        {
            m_entity = entity;
            Converter.ExpectChangeset();
            _contractWriter = new WsgContractWriter();
            // When true, the entity's instance id is written into the body, and an empty id makes
            // body generation throw RepositoryException. When false, no id is sent.
            _contractWriter.NewChangeStateIncludesInstanceId = includeInstanceId;
        }


        public Dictionary<string, string> RequestOptions { get; set; }

        public override string GenerateRequestBody()
        {
            var bodyString = new StringBuilder();
            using (var writer = new JsonTextWriter(new System.IO.StringWriter(bodyString)))
            {
                writer.WriteStartObject();
                // The contract writer emits property names, so it must run between
                // WriteStartObject and WriteEndObject.
                _contractWriter.WriteInstanceChangeState(Registry, writer, m_entity, ChangeState.New);
                if (RequestOptions != null)
                {
                    _contractWriter.WriteRequestOptions(writer, RequestOptions);
                }
                writer.WriteEndObject();
            }

            return bodyString.ToString();
        }
    }
}
