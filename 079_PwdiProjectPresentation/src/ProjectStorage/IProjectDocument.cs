/*
 * Declares operations on a stored project document. Actions such as Lock, Unlock, SaveLocally and
 * Close report their result as an HttpStatusCode. State properties and conversion to a DmsDocument
 * sit alongside them.
 */
using System.Net;
using DmsApi.Storage;

namespace PwdiProjectPresentation.ProjectStorage
{
    public interface IProjectDocument
    {
        HttpStatusCode UpdateLocalCopy();
        string Moniker { get; }
        HttpStatusCode Lock();
        HttpStatusCode SaveLocally();
        HttpStatusCode Unlock();
        HttpStatusCode Free();
        HttpStatusCode Close();
        HttpStatusCode Purge();
        HttpStatusCode UpdateServerCopy();
        bool Exists { get; }
        string ApplicationFilePath { get; }
        bool Locked { get; }
        string ID { get; }
        string FolderOdmaId { get; }
        DmsDocument AsDmsDocument();
        string LockDetails { get; }
    }
}
