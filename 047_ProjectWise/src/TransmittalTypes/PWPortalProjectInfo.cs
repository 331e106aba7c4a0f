/*
 * Plain holder for a portal project's name, manager, document controller and settings address.
 */
using System;

namespace TransmittalTypes
{
    public class PWPortalProjectInfo
    {
        public string Name;
        public string Manager;
        public string DocumentController;
        public Uri SettingsUri;
    }
}
