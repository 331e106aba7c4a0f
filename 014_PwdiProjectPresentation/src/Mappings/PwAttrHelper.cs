/*
 * Extension methods that turn a project or a connection into lists of attribute readers. A project
 * yields one ProjectAttrReader per attribute source, in the project's own order. A connection
 * yields one EnvironmentAttrReader per environment, sorted by name.
 */
using System.Collections.Generic;
using System.Linq;

using DmsApi.Interfaces;
using PwdiProject;
using DesignMetrics;
using DmsApi;

using SolriLia;

namespace PwdiProjectPresentation.Mappings
{
    public static class PwAttrHelper
    {
        public static List<IAttributeSource> GetProjectAttributeSources(this PwdiProject.Project project, bool useCachedValues = false )
        {
            using (var l = new ScopesLogger())
            {
                var RetVal = new List<IAttributeSource>();

                RetVal.AddRange(project.ProjectAttributesSources.Select(rp => new ProjectAttrReader(rp)));

                return RetVal;
            }
        }

        public static List<IAttributeSource> GetEnvironmentAttributeSources(this IConnection connenction)
        {
            using (var l = new ScopesLogger())
            {
                var RetVal = new List<IAttributeSource>();

                // A null connection gives an empty list rather than an exception.
                if (connenction != null)
                {
                    RetVal.AddRange(connenction.Environments.OrderBy(e => e.Name).Select( e => new EnvironmentAttrReader(e)));
                }

                return RetVal;
            }
        }
    }
}
