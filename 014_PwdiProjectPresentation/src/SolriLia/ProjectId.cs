/*
 * Identifies a project by name, path, ODMA id and connected project id. It can be built from a
 * loaded ProjectDocument or parsed back from the '|'-separated string that Id produces.
 */
namespace SolriLia
{
    public class ProjectId
    {
        public string Name { get; private set; }

        public string Path { get; private set; }

        public string Odmaid { get; private set; }

        public string ConnectedProjectId {get; private set;}

        /// <summary>
        /// Fields must not contain '|'. Id joins them with it and the parser splits on every
        /// occurrence, so an extra '|' would shift the fields.
        /// </summary>
        private const char Separator = '|';

        public ProjectId( ProjectDocument p )
        {
            Name = p.Project.Name;
            Path = p.Project.ProjectPath;
            Odmaid = p.Odmaid;
            ConnectedProjectId = p.Project.ConnectProjectId;
        }


        /// <summary>
        /// The id needs at least three fields, and the fourth is optional. For example, "N|P|O"
        /// gives Name N, Path P, Odmaid O and a null ConnectedProjectId.
        /// </summary>
        public ProjectId(string id)
        {
            string[] a = id.Split(Separator);
            Name = a[0];
            Path = a[1];
            Odmaid = a[2];
            if (a.Length > 3)
            {
                ConnectedProjectId = a[3];
            }
        }

        public string Id
        {
            // Always writes four fields, so a null ConnectedProjectId is written as empty,
            // "N|P|O|", and parses back as an empty string.
            get { return Name + Separator + Path + Separator + Odmaid + Separator + ConnectedProjectId;}
        }
    }
}
