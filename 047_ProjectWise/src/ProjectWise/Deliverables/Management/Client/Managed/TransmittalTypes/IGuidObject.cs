/*
 * Exposes a read-only GUID Id for any implementing object.
 */
using System;
using System.Xml.Serialization;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public interface IGuidObject
    {
        Guid Id { get; }
    }
}
