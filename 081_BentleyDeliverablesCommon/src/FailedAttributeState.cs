namespace Bentley.Deliverables.Common
{
    using System;
    using System.Collections.Generic;
    using System.Security;
    using System.Security.Permissions;

    [SecuritySafeCritical]
    public class FailedAttributeState
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="FailedAttributeState"/> class.
        /// </summary>
        ///
        /// <param name="hasEnvironment">   True if the document contains an Environment cell. </param>
        public FailedAttributeState(bool hasEnvironment)
        {
            HasEnvironment = hasEnvironment;
        }

        /// <summary>
        /// Gets information describing the invalid value expectation attributes in the
        /// document.
        /// </summary>
        /// <value>
        /// A Hashset containing the attibute names.
        /// </value>
        public HashSet<string> InvalidValueAttributes { get; } = new HashSet<string>();

        /// <summary>
        /// Gets the invalid value expectation files.
        /// </summary>
        /// <value>
        /// A List containing the filenames of the affected files.
        /// </value>
        public List<string> InvalidValueFiles { get; } = new List<string>();

        /// <summary>
        /// Gets information describing the missing required attributes.
        /// </summary>
        /// <value>
        /// A Hashset containing the attibute names.
        /// </value>
        public HashSet<string> MissingRequiredAttributes { get; } = new HashSet<string>();

        /// <summary>
        /// Gets the missing required files.
        /// </summary>
        /// <value>
        /// A List containing the filenames of the affected files.
        /// </value>
        public List<string> MissingRequiredFiles { get; } = new List<string>();

        /// <summary>
        /// Gets the missing attributes.
        /// </summary>
        /// <value>
        /// A Hashset containing the attibute names.
        /// </value>
        public HashSet<string> MissingAttributes { get; } = new HashSet<string>();

        /// <summary>
        /// Gets the missing attribute files.
        /// </summary>
        /// <value>
        /// A List containing the filenames of the affected files.
        /// </value>
        public List<string> MissingAttributeFiles { get; } = new List<string>();

        /// <summary>
        /// Gets the wrong document code errors.
        /// </summary>
        /// <value>
        /// The wrong document code errors.
        /// </value>
        public Dictionary<string, string> WrongDocumentCodeErrors { get; } = new Dictionary<string, string>();

        /// <summary>
        /// Gets or sets a value indicating whether errors were found.
        /// </summary>
        /// <value>
        /// True if errors were found, false if not.
        /// </value>
        public bool HasErrors { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether the document contains an Environment cell.
        /// </summary>
        /// <value>
        /// True if the document contains an Environment cell, false if not.
        /// </value>
        public bool HasEnvironment { get; set; }

        /// <summary>
        /// Adds a missing attribute.
        /// </summary>
        public void AddMissingAttribute(string attributeName, string documentFileName)
        {
            MissingAttributes.Add(attributeName);

            if (!MissingAttributeFiles.Contains(documentFileName))
            {
                MissingAttributeFiles.Add(documentFileName);
                HasErrors = true;
            }
        }
    }
}
