/*
 * Gives ProjectSchedulingSettings the inherited GetUpdateClass behaviour, passing client and class
 * name straight to the base constructor.
 */
using WSGSharp;

namespace BTSTypes.Objects
{
    public class ProjectSchedulingSettingsClass : GetUpdateClass<ProjectSchedulingSettings>, IProjectSchedulingSettingsClass
    {
        public ProjectSchedulingSettingsClass(Client client, string className) : base(client, className) { }
    }
}
