/*
 * Uploads a file in two steps. StartUpload returns a Guid and, through its out parameter, a uri,
 * and CommitUpload or CommitUploadProper then take a Guid id.
 */
using System;
using WSGSharp;

namespace BTSTypes
{
    public interface IUploadClass
    {
        Guid StartUpload(string repositoryId, string fileName, out string uri, string authenticationToken = null);

        Guid CommitUpload(string repositoryId, Guid Id, string authenticationToken = null);

        /// <summary>
        /// CommitUploadProper returns the Upload object, whereas CommitUpload returns only a Guid.
        /// </summary>
        Upload CommitUploadProper(string repositoryId, Guid Id, string authenticationToken = null);

        ISingleItemRequestMessage<Upload> StartUploadRequest(string repositoryId, string fileName);

        ISingleItemRequestMessage<Upload> CommitUploadRequest(string repositoryId, Guid id);
    }
}
