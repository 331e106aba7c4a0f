using System;
using Newtonsoft.Json;
using WSGSharp;
using System.Linq.Expressions;
using Newtonsoft.Json.Linq;
using Microsoft.WindowsAzure.Storage;
using Microsoft.WindowsAzure.Storage.Blob;
using BRIRIBEX.Model.Enum;

namespace BTSTypes
{
    public class Owner : BtsEntity
    {
        /// <summary>
        /// The company name of the Owner
        /// </summary>
        public string Name { get; set; }
        
        /// <summary>
        /// Attributes of the Owner
        /// </summary>
        [RelatedClass(
            "Own_Attrs", // relationship between Owner and Attribute
            "Attr", // Reference collection name of Attribute (class name)
            Direction.TO_DESERIALIZE, // Attribute table has the relationship id.
            false)]
        public OwnerAttribute[] Attributes { get; set; }

        /// <summary>
        /// Accounts of the Owner
        /// </summary>
        [RelatedClass(
            "Own_Accs", // relationship between Owner and Account: 32 characters at max, so be careful!
            "Account", // Reference collection name of Account (class name)
            Direction.TO_DESERIALIZE, // Account table has the relationship id
            false)]
        public Account[] Accounts { get; set; }

        /// <summary>
        /// Projects of the Owner
        /// </summary>
        [RelatedClass(
            "Own_Projs", // relationship between Owner and Project: 32 characters at max, so be careful!
            "Proj", // Reference collection name of Project (class name)
            Direction.TO_DESERIALIZE, // Project table has the relationship id
            false)]
        public Project[] Projects { get; set; }
    }
}
