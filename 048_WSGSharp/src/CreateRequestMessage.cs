/*
 * Adds a temporary id to an update request, stored in a TemporaryId request header. The first read
 * of TemporaryId generates a new Guid and adds it as that header. Later reads parse the header
 * back, so the id stays the same for the request.
 */
using System;
using System.Linq;

namespace WSGSharp
{
    internal class CreateRequestMessage<T> : UpdateRequestMessage<T>, ICreateRequestMessage<T>
    {
        public CreateRequestMessage(string requestUri, ITreeBuilder outTreeBuilder)
            : base(requestUri, outTreeBuilder)
        {
        }

        public Guid TemporaryId
        {
            get
            {
                if (RequestMessage.Headers.TryGetValues("TemporaryId", out var headers))
                {
                    return Guid.Parse(headers.SingleOrDefault());
                }
                else
                {
                    var temporaryId = Guid.NewGuid();
                    RequestMessage.Headers.Add("TemporaryId", temporaryId.ToString());
                    return temporaryId;
                }
            }
        }
    }
}
