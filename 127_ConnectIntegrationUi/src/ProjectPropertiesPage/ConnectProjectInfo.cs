using Bentley.Recommendation.API.V1;
using System;

namespace ConnectIntegration.Ui.ProjectPropertiesPage
    {
    /// <summary>
    /// Keeps information about the connect project associated with the document.
    /// </summary>
    class ConnectProjectInfo
        {
        /// <summary>
        /// Initializes a new instance of the <see cref="ConnectProjectInfo"/> class that only contains the project id provided.
        /// </summary>
        /// <param name="projectId">The project id.</param>
        public ConnectProjectInfo (Guid projectId)
            {
            Id = projectId;
            }

        /// <summary>
        /// Initializes a new instance of the <see cref="ConnectProjectInfo"/> class that provides the project's full information and its associated id.
        /// </summary>
        /// <param name="info">The project information.</param>
        public ConnectProjectInfo (ProjectInfo info)
            {
            Id = info.ID;
            Info = info;
            }

        /// <summary>
        /// Gets the project id.
        /// </summary>
        public Guid Id { get; private
 set; }

        /// <summary>
        /// Gets the project information. May be null when only the project id is known.
        /// </summary>
        public ProjectInfo? Info { get; private
 set; }
        }
    }
