using System;
using System.Runtime.InteropServices;

namespace Bentley.Connect.Cloud.Interface
{
    /// <summary>
    /// <para>A user invited to a published file (IPersonalPublishingConnector.GetInvitees).</para>
    /// </summary>
    [ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IPersonalPublishingInvitee
    {
        Guid InviteId { get; }
        string Email { get; }
    }

    /// <summary>
    /// <para>A user who has access to a published file (IPersonalPublishingConnector.GetConsumers).</para>
    /// </summary>
    [ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IPersonalPublishingFileConsumer
    {
        Guid UserId { get; }
        string Email { get; }
    }
}
