using System;
using System.ComponentModel;

namespace ConnectProjectsIntegration.Main
{
    /// <summary>
    /// A DMS project and its CONNECT project association, as the DMS client stores it.
    /// </summary>
    internal partial class PwProjectModel
    {
        /// <summary>
        /// The model of the DMS project with the given GUID, with the association that the DMS client holds for it.
        /// </summary>
        public static unsafe PwProjectModel Create(Guid pwProjectGuid)
        {
            var model = new PwProjectModel(pwProjectGuid);
            Guid connected = Guid.Empty;
            if (0 != Module1.aaApi_GetConnectedProjectAssociationByGUID((_GUID*)&pwProjectGuid, (_GUID*)&connected) && Guid.Empty != connected)
                model.m_connectProjectId = model.m_committedConnectProjectId = connected;
            return model;
        }

        /// <summary>
        /// Stores the chosen association (or its removal) in the DMS client.
        /// </summary>
        /// <returns>false where the DMS client refused it; the change then stays uncommitted</returns>
        public virtual unsafe bool CommitChanges()
        {
            if (!IsModified())
                return true;

            Guid project = m_pwProjectGuid;
            int stored;
            if (ConnectProjectId.HasValue)
            {
                Guid connected = ConnectProjectId.Value;
                stored = Module1.aaApi_SetConnectedProjectAssociationByGUID((_GUID*)&project, (_GUID*)&connected);
            }
            else
            {
                stored = Module1.aaApi_DeleteConnectedProjectAssociationByGUID((_GUID*)&project);
            }

            if (0 == stored)
                return false;
            m_committedConnectProjectId = ConnectProjectId;
            return true;
        }

        /// <summary>
        /// Goes back to the association last stored.
        /// </summary>
        public virtual void RevertChanges()
        {
            ConnectProjectId = m_committedConnectProjectId;
        }
    }
}
