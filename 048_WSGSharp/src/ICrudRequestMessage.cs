using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading.Tasks;

namespace WSGSharp
{
    /// <summary>
    /// A WSG request that is sent alone or in a batch, and the response read from it.
    /// </summary>
    public interface ICrudRequestMessage
    {
        HttpRequestMessage RequestMessage { get; }

        [Obsolete("Use GetResponseAsync instead")]
        object Response { get; }

        Task<object> GetResponseAsync();

        void SetResponseMessage(HttpResponseMessage responseMessage);
    }

    public interface ICrudRequestMessage<T> : ICrudRequestMessage
    {
        [Obsolete("Use GetResponseAsync instead")]
        new T Response { get; }

        new Task<T> GetResponseAsync();
    }

    public interface ISingleItemRequestMessage<T> : ICrudRequestMessage<T>
    {
    }

    public interface ICreateRequestMessage<T> : ISingleItemRequestMessage<T>
    {
        Guid TemporaryId { get; }
    }

    public interface IGetAllRequestMessage<T> : ICrudRequestMessage
    {
        [Obsolete("Use GetResponseAsync instead")]
        new IEnumerable<T> Response { get; }

        new Task<IEnumerable<T>> GetResponseAsync();
    }

    public interface IDeleteRequestMessage<T> : ICrudRequestMessage
    {
    }
}
