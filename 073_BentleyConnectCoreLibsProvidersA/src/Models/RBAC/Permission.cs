/*
 * Holds one permission record from the RBAC schema, with its context types kept in two forms: the
 * ContextTypes string array, which is sent and received, and the ContextTypesEnum list, which
 * WsgIgnore keeps out of serialization. VerifyContextTypes checks the string array in place and
 * throws on the first bad entry. ConvertEnumToStringArray rebuilds the string array from the enum
 * list. Its output always passes the check, because it writes at most one of each of the four
 * accepted names. The check compares names case-insensitively.
 */
using Bentley.REST.Yarc.Attributes.Wsg;
using Bentley.REST.Yarc.Interfaces;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions.Models.RBAC
{
    /// <summary>
    /// Permission
    /// </summary>
    [WsgSchema("RBAC")]
    public class Permission : IWsgRepositoryEntity
    {
        /// <inheritdoc />
        public string? InstanceId{get; set;}
        /// <inheritdoc />
        public string? SchemaName{get; set;}
        /// <inheritdoc />
        public string? ClassName{get; set;}

        /// <summary>
        /// Name
        /// </summary>
        public string? Name { get; set; }

        /// <summary>
        /// Description
        /// </summary>
        public string? Description { get; set; }

        /// <summary>
        /// ServiceGPRId
        /// </summary>
        public int? ServiceGPRId { get; set; }

        /// <summary>
        /// CategoryId
        /// </summary>
        public int CategoryId { get; set; }

        /// <summary>
        /// ContextTypes
        /// </summary>
        public string[]? ContextTypes { get; set; }

        /// <summary>
        /// ContextTypesEnum
        /// </summary>
        [WsgIgnore]
        public IEnumerable<ValidContextTypes>? ContextTypesEnum { get; set; } = null;

        /// <summary>
        /// Verify ContextTypes
        /// </summary>
        public void VerifyContextTypes()
        {
            // Rejects a missing array and any array longer than four, since at most four distinct
            // context types exist; an empty array passes and the loop below does nothing.
            if (ContextTypes == null || ContextTypes.Count() > 4)
            {
                throw new ArgumentException("List cannot be null");
            }

            // This list is used to check and make sure that you are not adding the
            // same context type twice
            List<ValidContextTypes> verifyList = new List<ValidContextTypes>();

            // Each entry claims its enum value the first time it is seen, so a repeat of a type in
            // any letter case fails. For example, {"Project", "ASSET"} passes, but {"project",
            // "Project"} throws on the second entry.
            foreach (var item in ContextTypes)
            {
                // Convert every item to lower case to avoid case sensitivity issues
                switch(item.ToLower())
                {
                    case "project":
                        // This duplicate check, repeated in each case below, runs before the Add,
                        // so the first occurrence is accepted and only the second one throws.
                        if (verifyList.Contains(ValidContextTypes.Project))
                        {
                            throw new ArgumentException("Cannot have two of the same context type");
                        }
                        else
                        {
                            verifyList.Add(ValidContextTypes.Project);
                        }
                        break;
                    // Follows the same claim-then-reject pattern as the project case, keyed on
                    // ValidContextTypes.Object.
                    case "object":
                        if (verifyList.Contains(ValidContextTypes.Object))
                        {
                            throw new ArgumentException("Cannot have two of the same context type");
                        }
                        else
                        {
                            verifyList.Add(ValidContextTypes.Object);
                        }
                        break;
                    // Follows the same pattern, keyed on ValidContextTypes.Asset.
                    case "asset":
                        if (verifyList.Contains(ValidContextTypes.Asset))
                        {
                            throw new ArgumentException("Cannot have two of the same context type");
                        }
                        else
                        {
                            verifyList.Add(ValidContextTypes.Asset);
                        }
                        break;
                    // Follows the same pattern, keyed on ValidContextTypes.Organization.
                    case "organization":
                        if (verifyList.Contains(ValidContextTypes.Organization))
                        {
                            throw new ArgumentException("Cannot have two of the same context type");
                        }
                        else
                        {
                            verifyList.Add(ValidContextTypes.Organization);
                        }
                        break;
                    // Any other name, including an empty string, stops validation at that entry,
                    // and later entries are not examined.
                    default:
                        throw new ArgumentException("valid ContextTypes are project, asset, organization, and object");
                }
            }
        }

        /// <summary>
        /// Transforms ContextTypesEnum items into strings and
        /// Adds them to the ContextTypes field.
        /// </summary>
        public void ConvertEnumToStringArray()
        {
            // Builds a new list, so the previous ContextTypes contents are discarded rather than
            // merged.
            List<string> convertedStrings = new List<string>();
            // ContextTypesEnum must be set before this call, because a foreach over null throws
            // NullReferenceException.
            foreach(var item in ContextTypesEnum)
            {
                switch(item)
                {
                    case ValidContextTypes.Asset:
                        // The Contains guards drop repeated enum values and keep first-seen order.
                        // For example, [Asset, Project, Asset] becomes {"Asset", "Project"}.
                        if (!convertedStrings.Contains("Asset"))
                        {
                            convertedStrings.Add("Asset");
                        }
                        break;
                    case ValidContextTypes.Project:
                        if (!convertedStrings.Contains("Project"))
                        {
                            convertedStrings.Add("Project");
                        }
                        break;
                    case ValidContextTypes.Organization:
                        if (!convertedStrings.Contains("Organization"))
                        {
                            convertedStrings.Add("Organization");
                        }
                        break;
                    case ValidContextTypes.Object:
                        if (!convertedStrings.Contains("Object"))
                        {
                            convertedStrings.Add("Object");
                        }
                        break;
                }
            }
            // Overwrites ContextTypes even when the enum list is empty, which leaves an empty
            // array.
            ContextTypes = convertedStrings.ToArray();
        }
    }
}
