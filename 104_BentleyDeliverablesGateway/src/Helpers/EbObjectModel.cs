/*
 * A plain property bag describing an object by id, names, URL and class, plus a not-found flag and
 * error text. It holds no logic.
 */
using Bentley.Deliverables.Gateway;

namespace Bentley.Deliverables.Gateway.Helpers
{
    public class EbObjectModel
    {
        public string Id { get; set; }
        public string DisplayName { get; set; }
        public string Code { get; set; }
        public string Number { get; set; }
        public string Url { get; set; }
        public string ClassName { get; set; }
        public EbObjectClassType ClassTypeName { get; set; }

        public bool NotFound { get; set; }
        public string ErrorDescription { get; set; }
    }
}
