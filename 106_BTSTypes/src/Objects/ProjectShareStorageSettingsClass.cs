/*
 * Adds a two-argument Create on top of the inherited Class<ProjectShareStorageSettings> members.
 */
using System.Linq.Expressions;
using WSGSharp;

namespace BTSTypes.Objects
{
    public class ProjectShareStorageSettingsClass : Class<ProjectShareStorageSettings>, IProjectShareStorageSettingsClass
    {
        public ProjectShareStorageSettingsClass(Client client, string className) : base(client, className) { }

        public ProjectShareStorageSettings Create(string repository, ProjectShareStorageSettings value)
        {
            // The anonymous object names only Settings, so Type and any other members are left out
            // of the selection passed to the inherited Create.
            return Create(repository, value, x => new
            {
                x.Settings
            });
        }
    }
}
