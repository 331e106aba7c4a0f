namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public enum PackageDirection
    {
        /// <summary>Draft or todo state, only exists on the client.</summary>
        Draft = 0,
        /// <summary>Received via a link.</summary>
        Incoming = 1,
        /// <summary>Sent via a link, typically in Issued state.</summary>
        Outgoing = 2,
    }
}
