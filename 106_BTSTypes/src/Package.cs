/*
 * Base shape for OutgoingRFI, adding a name, comment, code and classification label to BtsEntity.
 */
using WSGSharp;
using BRIRIBEX.Model.Enum;

namespace BTSTypes
{
    public class Package : BtsEntity
    {
        public string Name { get; set; }

        public string Comment { get; set; }

        public string Code { get; set; }

        public string ClassificationLabel { get; set; }
    }
}
