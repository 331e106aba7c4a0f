using System;
using System.Net.Http;
using System.Threading.Tasks;

namespace WSGSharp
{
    /// <summary>
    /// An asynchronous WSG request.
    /// </summary>
    public interface IWSGRequestMessage
    {
        HttpRequestMessage RequestMessage { get; }
    }

    public interface IWSGRequestMessage<TResponse> : IWSGRequestMessage
    {
        Task<TResponse> ConstructResponseAsync(HttpResponseMessage responseMessage);
    }

    /// <summary>
    /// The result of an asynchronous WSG request.
    /// </summary>
    public interface IWSGResponse
    {
        Exception Error { get; }
    }

    public interface IWSGResponse<T> : IWSGResponse
    {
        T Result { get; }
    }
}
