/*
 * Base for WSG request builders: it holds the type registry, a JSON converter and a URL targetter
 * for TRepoEntity, and leaves the HTTP method and the body to subclasses. Every ExecuteAsync
 * overload ends in the HttpClient one. That overload asks the subclass for its body, builds the
 * request for the generated URL, lets the context's OnBeforeRequest handlers see it, sends it, and
 * wraps the response with the converter's function.
 */
using Bentley.REST.Yarc.Converters;
using Bentley.REST.Yarc.Helpers;
using Bentley.REST.Yarc.Interfaces;
using Bentley.REST.Yarc.Interfaces.Builders;
using Bentley.REST.Yarc.Results;
using System;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using Yarc.Events;

namespace Bentley.REST.Yarc.Builders.WsgBuilders
{
	internal abstract class WsgRequestBuilder<TRepoEntity> : IRepositoryOperationBuilder<TRepoEntity>
		where TRepoEntity : IWsgRepositoryEntity, new()
	{
		private WsgRepositoryContext _context;

		private HttpClient m_providedBasicClient;
		private HttpClient m_providedHandlerClient;
		private HttpClientHandler m_providedHandler;

		public ITypeRegistry Registry { get; } = TypeRegistry.Instance;

		public IWsgJsonConverterHelper JsonHelper { get; } = new WsgJsonConverterHelper();

		public abstract HttpMethod RequestMethod { get; }

		public WsgRepositoryContext Context { get { return _context; } }

		public Type RepoEntityType { get; }

		public WsgJsonConverter<TRepoEntity> Converter { get; }

		public WsgUrlTargetter UrlTargetter { get; }

		public Uri RequestUri => new Uri(UrlTargetter.Generate());

		protected WsgRequestBuilder(WsgRepositoryContext context)
		{
			_context = context;
			RepoEntityType = typeof(TRepoEntity);
			Converter = new WsgJsonConverter<TRepoEntity>(Registry);

			// A fresh targetter is aimed at the registry's entity and schema names for
			// TRepoEntity.
			UrlTargetter = new WsgUrlTargetter(context)
			{
				TargetEntityName = Registry.GetEntityName(RepoEntityType),
				TargetSchema = Registry.GetEntitySchemaName(RepoEntityType)
			};
		}

		protected WsgRequestBuilder(WsgRepositoryContext context, WsgUrlTargetter chainedTargetter)
		{
			_context = context;
			RepoEntityType = typeof(TRepoEntity);
			Converter = new WsgJsonConverter<TRepoEntity>(Registry);

			// Takes the caller's targetter rather than building one from the registry names.
			UrlTargetter = chainedTargetter;
		}

		protected WsgRequestBuilder(WsgRepositoryContext context, WsgUrlTargetter chainedTargetter, WsgJsonConverter<TRepoEntity> converter)
		{
			_context = context;
			RepoEntityType = typeof(TRepoEntity);
			Converter = converter;

			UrlTargetter = chainedTargetter;
		}

		public Task<IExecutionResult<TRepoEntity>> ExecuteAsync()
		{
			// A plain client is made on first use with a two-minute timeout and kept for later
			// calls on this builder.
			if (m_providedBasicClient == null)
			{
				m_providedBasicClient = new HttpClient();
				m_providedBasicClient.Timeout = TimeSpan.FromMinutes(2);
			}

			return ExecuteAsync(m_providedBasicClient);
		}

		public Task<IExecutionResult<TRepoEntity>> ExecuteAsync(HttpClientHandler clientHandler)
		{
			// A new client is built only when none exists or a different handler object is passed;
			// passing the same handler again reuses the cached client.
			if (m_providedHandlerClient == null || !ReferenceEquals(m_providedHandler, clientHandler))
			{
				m_providedHandler = clientHandler;
				m_providedHandlerClient = new HttpClient(clientHandler);
				m_providedHandlerClient.Timeout = TimeSpan.FromMinutes(2);
			}

			return ExecuteAsync(m_providedHandlerClient);
		}

		public async Task<IExecutionResult<TRepoEntity>> ExecuteAsync(HttpClient client)
		{
			string requestBody = GenerateRequestBody();

			HttpRequestMessage request = new HttpRequestMessage(RequestMethod, new Uri(UrlTargetter.Generate()));

			// Content is attached only for a non-empty body, as UTF-8 JSON.
			if (!string.IsNullOrEmpty(requestBody))
			{
				request.Content = new StringContent(requestBody, Encoding.UTF8, "application/json");
			}

			// This is awaited before sending, so handlers see the finished request, content
			// included, before it goes out.
			await _context.Events.OnBeforeRequest.Invoke(new HandleBeforeRequestEventContext()
			{
				Request = request
			}).ConfigureAwait(false);

			HttpResponseMessage response = await client.SendAsync(request).ConfigureAwait(false);
			string responseText = await response.Content.ReadAsStringAsync().ConfigureAwait(false);

			// No status check happens here; the result gets the request body, the response, its
			// text and the converter function whatever the status.
			return new WsgExecutionResult<TRepoEntity>(requestBody, response, responseText, Converter.ConverterFunction);
		}

		public abstract string GenerateRequestBody();
	}
}
