/*
 * A nested enum of package directions with explicit codes 1 to 3; none uses 0.
 */
namespace BTSTypes {
    using System.Linq.Expressions;
    using System.Xml.Serialization;


    public partial class Operations {
        public enum PackageDirection {
            Incoming = 1,
            Outgoing = 2,
            Draft = 3
        }
    }
}
