using System;

namespace DmsApi.Interfaces
{
    public interface IConnectionSettings
    {
        /// <summary>
        /// Locale currently used by connection (e.g. en-US, fr-FR, ...)
        /// </summary>
        string CurrentWinCultureCode { get; }

        /// <summary>
        /// Returns true if currently used authentication mode is Seed.
        /// </summary>
        bool IsUseCaptive { get; }

        /// <summary>
        /// Returns true if DMS set to Off.
        /// </summary>
        bool IsDmsOff { get; }

        /// <summary>
        /// Returns true if Audit Trail is enabled.
        /// </summary>
        bool IsAuditTrailEnabled { get; }

        /// <summary>
        /// Returns true if Select Reference dialog is enabled
        /// </summary>
        bool IsSelectReferenceDialogEnabled { get; }

        string CurrentOperation { get; set; }

        /// <summary>
        /// Returns string attribute of the datasource
        /// </summary>
        /// <param name="guid"></param>
        /// <param name="settingId"></param>
        /// <returns></returns>
        string GetDataSourceStringAttribute(Guid guid, int settingId);
    }
}
