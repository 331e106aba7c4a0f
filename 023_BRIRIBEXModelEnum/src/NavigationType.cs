/*
 * Three navigation enums whose zero member is None or General; NavigationTypeHelper maps every
 * member except the None ones to a lowercase string.
 */
using System;

namespace BRIRIBEX.Model.Enum
{
    //NavigationType
    public enum NavigationPackage
    {
        /// <summary>
        /// None has no string mapping, so GetPackageValue(None) throws KeyNotFoundException.
        /// </summary>
        None = 0,
        DraftTransmittal,
        OutgoingTransmittal,
        IncomingTransmittal,
        DraftRfi,
        OutgoingRfi,
        IncomingRfi,
        DraftCorrespondence,
        OutgoingCorrespondence,
        IncomingCorrespondence
    }

    public enum NavigationPage
    {
        None = 0,
        PackageList,
        Settings
    }

    public enum NavigationSettingsTab
    {
        General = 0,
        Identification,
        Participants,
        CoverLetters,
        Purposes,
        Attributes,
        Scheduling,
        DxMatrix,
        Storage,
        Notifications
    }
}
