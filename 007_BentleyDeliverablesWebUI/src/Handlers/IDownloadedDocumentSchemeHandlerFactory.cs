/*
 * CefSharp scheme handler factory that also reports the scheme name and domain name it serves.
 */
using CefSharp;

namespace Bentley.Deliverables.WebUI.Handlers
{
    public interface IDownloadedDocumentSchemeHandlerFactory : ISchemeHandlerFactory
    {
        string SchemeName { get; }

        string DomainName { get; }
    }
}
