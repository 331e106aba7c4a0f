using BRIRIBEX.Model.Enum;
using System;
using System.Linq.Expressions;
using WSGSharp;

namespace BTSTypes
{
  /// <summary>
  /// Creates file bindings for an existing file from plain arguments.
  /// </summary>
  public class FileBindingClass: Class<FileBinding>, IFileBindingClass
  {
    public FileBindingClass(Client client, string className) : base(client, className)
    {
    }
    
    /// <summary>
    /// File is set to a stub holding only fileId, which identifies the existing file to link. Only
    /// the properties in the selector are sent; Id is not.
    /// </summary>
    public FileBinding Create(string repositoryId, Guid fileId, string bindingUrl,
      FileSourceType bindingType, bool isSource = false, int revision = 0, string authenticationToken = null)
    {
      return this.Create(repositoryId,
        new FileBinding
        {
          BindingUrl = bindingUrl,
          BindingType = bindingType,
          File = new File()
          {
            Id = fileId
          },
          IsSource = isSource,
          Revision = revision
        },
        x => new { x.File, x.BindingType, x.BindingUrl, x.IsSource, x.Revision },
        authenticationToken);
    }

    /// <summary>
    /// Builds the same create request as Create but returns it without sending, so the caller
    /// decides when to send it.
    /// </summary>
    public ICreateRequestMessage<FileBinding> CreateRequest(string repositoryId, Guid fileId, string bindingUrl,
      FileSourceType bindingType, bool isSource = false, int revision = 0)
    {
      return this.CreateRequest(repositoryId,
        new FileBinding
        {
          BindingUrl = bindingUrl,
          BindingType = bindingType,
          File = new File()
          {
            Id = fileId
          },
          IsSource = isSource,
          Revision = revision
        },
        x => new { x.File, x.BindingType, x.BindingUrl, x.IsSource, x.Revision });
    }
  }
}
