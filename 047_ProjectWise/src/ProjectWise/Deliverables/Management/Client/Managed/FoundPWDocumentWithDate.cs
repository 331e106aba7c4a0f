/*
 * Pairs an integer flag value with a last-modified time and a sequence number; the constructor
 * sets all three, but the public fields stay writable afterwards.
 */
using System;

namespace ProjectWise.Deliverables.Management.Client.Managed
{
    internal class FoundPWDocumentWithDate
    {
        public int ItemFlags;
        public DateTime LastModified;
        public int SequenceNumber;

        public FoundPWDocumentWithDate(int flags, DateTime dateTime, int sequenceNumber)
        {
            ItemFlags = flags;
            LastModified = dateTime;
            SequenceNumber = sequenceNumber;
        }
    }
}
