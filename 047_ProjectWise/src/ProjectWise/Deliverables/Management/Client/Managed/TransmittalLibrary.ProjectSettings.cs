/*
 * Holds the repository client that the other parts of TransmittalLibrary use for their remote
 * calls. It also reads one project's settings by its BentleyConnectKey, loading related
 * participants, the manager's email and item attribute templates in the same request.
 */
using System.Linq;
using System.Collections.Generic;

namespace ProjectWise.Deliverables.Management.Client.Managed
{
    public partial class TransmittalLibrary
    {
        /// <summary>
        /// Shared by the other partial files of this class for all their remote operations and
        /// request builders.
        /// </summary>
        private BTSTypes.Repository m_wsgClient;

        protected BTSTypes.Project GetTransmittalProjectSettings(ILogContext logScope, string bentleyConnectKey)
        {
            logScope.Log("Client.Projects.GetAll ({0})", bentleyConnectKey);

            // The projection selects which related data is loaded with each project. That covers
            // its attributes, the manager's email, each participant's user info, and each
            // attribute template set with its templates, their attributes and their predefined
            // values.
            IEnumerable<BTSTypes.Project> projects = m_wsgClient.Projects.GetAll(bentleyConnectKey,
                               x => new
                               {
                                   x = x,
                                   Attributes = x.Attributes,
                                   ProjectManager = new { Account = new { Email = x.ProjectManager.UserInfo.Email } },

                                   Participants =
                                   x.ProjectParticipants.Select(pp => new
                                   {
                                       pp = pp,
                                       UserInfo = pp.UserInfo
                                   }),

                                   PackageItemAttributeTemplatesSets = x.PackageItemAttributeTemplatesSets.Select(s => new
                                   {
                                       s = s,
                                       ItemAttributeTemplates = s.ItemAttributeTemplates.Select(a => new
                                       {
                                           a = a,
                                           Attributes = a.Attributes,
                                           PredefinedValues = a.PredefinedValues
                                       })
                                   })
                               }, x => x.Uri == bentleyConnectKey, 0u, 0u, null);

            // Returns null when no project matches the key, and throws InvalidOperationException
            // if more than one does.
            return projects.SingleOrDefault();
        }
    }
}
