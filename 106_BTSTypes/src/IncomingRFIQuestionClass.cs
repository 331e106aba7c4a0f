/*
 * Exposes RFI questions through GetClass, forwarding the client and class name unchanged.
 */
using WSGSharp;

namespace BTSTypes
{
    public class IncomingRFIQuestionClass : GetClass<IncomingRFIQuestion>, IIncomingRFIQuestionClass
    {
        public IncomingRFIQuestionClass(Client client, string className) : base(client, className)
        {
        }
    }
}
