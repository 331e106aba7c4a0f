/*
 * Declares a contract exposing one read-only portal URI string to implementers.
 */
namespace TransmittalLib {
    public interface IUrlProvider {
        string PortalUri {
            get;
        }
    }
}
