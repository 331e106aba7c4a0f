/*
 * Deletes entities of type T from a repository, either by Guid or by an entity's Id. Each delete
 * is sent at once through the client or built as a request message for later sending, and the
 * constructor first registers T under the given class name on the client.
 */
using System;

namespace BTSTypes
{
    public abstract class DeleteClass<T> where T : BtsEntity
    {
        protected readonly WSGSharp.Client m_client;

        protected DeleteClass(WSGSharp.Client client, string className)
        {
            m_client = client;
            client.RegisterType(typeof(T), className);
        }

        public void Delete(
            string repositoryId,
            Guid id,
            string authenticationToken = null)
            => m_client.Delete<T>(id.ToString(), repositoryId, authenticationToken);

        public void Delete(
            string repositoryId,
            T input,
            string authenticationToken = null)
        {
            // An Id still at its default, Guid.Empty, is rejected before the client is called; the
            // Guid overloads above and below do no such check.
            if (input.Id == default(Guid))
                throw new ArgumentException($"{nameof(input)}.Id not assigned", nameof(input));

            m_client.Delete<T>(input.Id.ToString(), repositoryId, authenticationToken);
        }

        public WSGSharp.IDeleteRequestMessage<T> DeleteRequest(
            string repositoryId,
            Guid id)
            => m_client.DeleteRequest<T>(id.ToString(), repositoryId);

        public WSGSharp.IDeleteRequestMessage<T> DeleteRequest(
            string repositoryId,
            T input)
        {
            if (input.Id == default(Guid))
                throw new ArgumentException($"{nameof(input)}.Id not assigned", nameof(input));

            return m_client.DeleteRequest<T>(input.Id.ToString(), repositoryId);
        }
    }
}
