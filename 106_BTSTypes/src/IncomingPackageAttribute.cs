/*
 * Declares per-package recipient counts (acknowledged, to acknowledge, responded, to respond) and
 * package attributes, each linked back to one incoming package.
 */
using System;
using WSGSharp;

namespace BTSTypes
{
    public class IncomingPackageRecipientsStats
    {
        [RelatedClass("IP_IPRecipStats", "IP", Direction.One)]
        public IncomingPackage Package { get; set; }
        public int Acknowledged { get; set; }
        public int ToAcknowledge { get; set; }
        public int Responded { get; set; }
        public int ToRespond { get; set; }
    }

    public class IncomingPackageAttribute : Attribute
    {
        [RelatedClass("IP_Attrs", "IP", Direction.One)]
        public IncomingPackage Package { get; set; }
    }
}
