/*
 * Property bag of a project instance, serialized under the same PascalCase keys that the registry
 * filter in Global uses, so values here line up with that query.
 */
using System.Runtime.Serialization;

namespace ContextRegistryAPI
{
    [DataContract]
    class ProjectInstanceProperties
    {
        private string pName;
        private string pNumber;
        private string pIndustry;
        private string pType;
        private string pSolutionType;
        private bool pAllowExternalMembers;
        private string pUltimateRefId;

        [DataMember(Name = "Name")]
        public string Name
        {
            get { return pName;  }
            set { pName = value; }
        }

        /// <summary>
        /// Number has no counterpart in the filter or in Global's fixed values.
        /// </summary>
        [DataMember(Name = "Number")]
        public string Number
        {
            get { return pNumber; }
            set { pNumber = value; }
        }

        [DataMember(Name = "Industry")]
        public string Industry
        {
            get { return pIndustry; }
            set { pIndustry = value; }
        }

        [DataMember(Name = "Type")]
        public string Type
        {
            get { return pType; }
            set { pType = value; }
        }

        [DataMember(Name = "SolutionType")]
        public string SolutionType
        {
            get { return pSolutionType; }
            set { pSolutionType = value;  }
        }

        /// <summary>
        /// The C# name drops "Team", but the serialized key is AllowExternalTeamMembers, which is
        /// the key the filter tests for true.
        /// </summary>
        [DataMember(Name = "AllowExternalTeamMembers")]
        public bool AllowExternalMembers
        {
            get { return pAllowExternalMembers; }
            set { pAllowExternalMembers = value; }
        }

        /// <summary>
        /// The filter compares this key against its {0} argument.
        /// </summary>
        [DataMember(Name = "UltimateRefId")]
        public string UltimateRefId
        {
            get { return pUltimateRefId; }
            set { pUltimateRefId = value; }
        }
    }
}
