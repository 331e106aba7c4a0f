/*
 * Plain holder for a portal project's name, manager, document controller and settings URI.
 */
using System;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public class PWPortalProjectInfo
    {
        public string Name;
        public string Manager;
        public string DocumentController;
        public Uri SettingsUri;
    }
}
