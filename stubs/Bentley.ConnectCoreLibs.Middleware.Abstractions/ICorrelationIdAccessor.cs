// Stand-in for Bentley.ConnectCoreLibs.Middleware.Abstractions.ICorrelationIdAccessor of the maker's middleware
// library (not served): gives the correlation id of the request being served.
namespace Bentley.ConnectCoreLibs.Middleware.Abstractions
{
    public interface ICorrelationIdAccessor
    {
        string GetCorrelationId();
    }
}
