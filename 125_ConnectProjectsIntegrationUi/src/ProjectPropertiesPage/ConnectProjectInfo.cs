/*
 * Holds a project's Guid, optionally with its full ProjectInfo record; the Guid-only constructor
 * leaves Info null, while the other takes the Id from the record.
 */
using System;
using Bentley.Recommendation.API.V1;

namespace ConnectProjectsIntegration.Ui.ProjectPropertiesPage
{
    class ConnectProjectInfo
    {
        public ConnectProjectInfo(Guid projectId)
        {
            this.Id = projectId;
        }

        public ConnectProjectInfo(ProjectInfo info)
        {
            this.Id = info.ID;
            this.Info = info;
        }

        public Guid Id { get; private set; }

        public ProjectInfo? Info { get; private set; }
    }
}
