/*
 * Holds a repository id and type and converts them to and from a single "id|number" string.
 */
using System;

namespace PwdiProject
{
    public class Repository
    {
        public Repository() { }
        internal Repository(string source)
        {
            FromString(source);
        }
        public string RepositoryId { get; set; }
        public RepositoryType RepositoryType { get; set; }

        /// <summary>
        /// Joins the id and the numeric type, so SystemRepository with id "abc" gives "abc|10".
        /// </summary>
        public string ToString()
        {
            return RepositoryId + "|" + ((int)RepositoryType).ToString();
        }

        /// <summary>
        /// Splits on '|': the first part becomes the id and the second is parsed as the type
        /// number, so a string with no '|' throws.
        /// </summary>
        public void FromString(string str)
        {
            var parts = str.Split('|');
            RepositoryId = parts[0];
            RepositoryType = (RepositoryType)Int32.Parse(parts[1]);
        }
    }
    //
    // Summary:
    //     Specifies the type of the repository.
    public enum RepositoryType
    {
        //
        // Summary:
        //     Project repository.
        ProjectRepository = 0,
        //
        // Summary:
        //     Standard repository.
        SystemRepository = 10,
        SystemRepositoryHidden = 20,
        DMSTypeLibrary = 30,
        //
        // Summary:
        //     None repository.
        None = 40,
    }
}
