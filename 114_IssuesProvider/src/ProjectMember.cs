/*
 * Reads a member's name, email, user ID and role flag from the properties of a wrapped Instance;
 * the fields the wrapper inherits from Instance stay unset.
 */
using IssuesProvider.IrsModel;

namespace IssuesProvider
{
    public class ProjectMember : Instance
    {

        Instance _instance;
        public ProjectMember(Instance instance)
        {
            _instance = instance;
        }

        public string Name
        {
            get { return _instance.properties["Name"] as string; }
        }

        public string Email
        {
            get { return _instance.properties["Email"] as string; }
        }

        public string UserId
        {
            get { return _instance.properties["UserId"] as string; }
        }

        //  Properties["IsRole"] = False - INDIVIDUAL USER
        //  Properties["IsRole"] = True - GROUP / COMPANY USER
        public bool IsRole
        {
            // Casts directly, so a missing key throws KeyNotFoundException, and a null or non-bool
            // value throws.
            get { return (bool)_instance.properties["IsRole"]; }
        }


    }
}
