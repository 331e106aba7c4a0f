/*
 * Contract for reading and toggling document-management integration, with change notification.
 */
using System;

namespace ODMAManagedArx
{
    public interface IDmsOnOffProvider
    {
        bool DmsEnabled { get; set; }
        event EventHandler DmsStateChanged;
        bool CanChangeState { get;}
        bool GlobalDmsEnabled { get; }
    }
}
