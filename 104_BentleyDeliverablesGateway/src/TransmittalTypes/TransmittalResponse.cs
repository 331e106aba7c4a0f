/*
 * Holds one possible transmittal response; SequenceNumber stays -1 until set, and EBUri defaults
 * to null.
 */
using System;

using BTSTypes;
using BTSTypes.Operation.GetIncomingPackage;

namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
    public class TransmittalResponse
    {
        public Guid Id;
        public string EBUri;
        public string Name;
        public PWResponseType Type;
        public int SequenceNumber = -1;
    }
}
