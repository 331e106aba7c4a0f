/*
 * Creates file entities from plain arguments, either sending them at once or returning a request
 * message to send later.
 */
using BRIRIBEX.Model.Enum;
using System;
using System.Linq.Expressions;
using WSGSharp;
using BTSTypes;

namespace BTSTypes
{
  public class FileClass : CreateClass<File>, IFileClass
  {
    public FileClass(Client client, string className) : base(client, className)
    {
    }

    /// <summary>
    /// Optional revision and type are sent even when null, since the selector always includes them.
    /// </summary>
    public File Create(string repositoryId, string url, string name, long size,
      FileSourceType sourceType, int? revision = null, FileType? type = null,
      string authenticationToken = null)
    {
      return this.Create(repositoryId,
        new File
        {
          Name = name,
          Url = url,
          Type = type,
          Size = size,
          SourceType = sourceType,
          Revision = revision
        },
        x => new { x.Name, x.Url, x.Type, x.Size, x.Revision, x.SourceType },
        authenticationToken);
    }

    public ICreateRequestMessage<File> CreateRequest(string repositoryId, string url, string name, long size,
      FileSourceType sourceType, int? revision = null, FileType? type = null)
    {
      // Builds the request through the client directly, with the repository id given last, and
      // sends nothing.
      return m_client.CreateRequest(new File
      {
        Name = name,
        Url = url,
        Type = type,
        Size = size,
        SourceType = sourceType,
        Revision = revision
      },
      x => new { x.Name, x.Url, x.Type, x.Size, x.Revision, x.SourceType },
        repositoryId);
    }

  }
}
