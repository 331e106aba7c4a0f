/*
 * Turns a project object into a sorted list of name/value string pairs for display by reading each
 * public property through reflection on its runtime type. Properties named in an ignore list are
 * skipped. Array properties of categories, statuses or stages expand into one entry per element,
 * and every other property becomes a single entry holding its ToString text.
 * GetDefaultPropertyIgnoreList supplies the usual exclusions, which callers may extend before
 * passing the list to Create.
 */
using Bentley.Connect.Client.API.V1.Interface;
using Bentley.ProjectWise.Logging.Managed;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace Bentley.ProjectWise.ConnectIntegration.Utils
{
    /// <summary>
    /// Container class for project properties used for lists, etc.
    /// </summary>
    class ProjectProperty
    {
        /// <summary>
        /// Create never leaves Value null and uses an empty string in its place.
        /// </summary>
        public string Name { get; set; }
        public string Value { get; set; }
    }

    /// <summary>
    /// Static helper class.
    /// </summary>
    class ProjectProperties
    {
        public static List<ProjectProperty> Create(IProjectInfo project, IEnumerable<string> propertyIgnoreList)
        {
            // A null project is logged and rejected, while a null ignore list only means that
            // nothing is skipped.
            if(project == null)
            {
                Log.Error(@"pwise.aawindms.ConnectIntegration.Ui", typeof(ProjectProperties), @"Invalid parameter 'project' passed to function.", @"Create", 42);
                throw new ArgumentNullException(@"project");
            }

            var result = new List<ProjectProperty>();

            // Reading the runtime type returns its public properties, including ones not declared
            // on IProjectInfo.
            var properties = project.GetType().GetProperties();
            foreach (var property in properties)
            {
                // Matching uses the exact, case-sensitive property name.
                if (propertyIgnoreList?.Contains(property.Name) ?? false)
                    continue;

                object object_;
                try
                {
                    var type = property.PropertyType;
                    // Each array element gets its own entry, and all of them share one compound
                    // name such as Categories.Name. A null array adds nothing, and the continue at
                    // the end of this block keeps the array itself from also being listed as a
                    // single value.
                    if (type == typeof(ICategory[]) || type == typeof(IStatus[]) || type == typeof(IStage[]))
                    {
                        if(type == typeof(ICategory[]))
                        {
                            var categories = property.GetValue(project) as ICategory[];   
                            if(categories != null)
                            {
                                foreach(var category in categories)
                                {
                                    // The compound name is checked here rather than the plain
                                    // property name. An ignore list can therefore drop just the
                                    // elements, while a plain-name entry drops the whole property
                                    // earlier.
                                    if (propertyIgnoreList?.Contains(property.Name + ".Name") ?? false)
                                        continue;

                                    result.Add(new ProjectProperty
                                    {
                                        Name = property.Name + ".Name",
                                        Value = category.Name ?? ""
                                    });
                                }
                            }
                        }
                        else if (type == typeof(IStatus[]))
                        {
                            var stati = property.GetValue(project) as IStatus[];
                            if (stati != null)
                            {
                                foreach(var status in stati)
                                {
                                    if (propertyIgnoreList?.Contains(property.Name + ".Description") ?? false)
                                        continue;

                                    result.Add(new ProjectProperty
                                    {
                                        Name = property.Name + ".Description",
                                        Value = status.Description ?? ""
                                    });
                                }
                            }
                        }
                        else if (type == typeof(IStage[]))
                        {
                            var stages = property.GetValue(project) as IStage[];
                            if (stages != null)
                            {
                                foreach(var stage in stages)
                                {
                                    if (propertyIgnoreList?.Contains(property.Name + ".Description") ?? false)
                                        continue;

                                    result.Add(new ProjectProperty
                                    {
                                        Name = property.Name + ".Description",
                                        Value = stage.Description ?? ""
                                    });
                                }
                            }
                        }

                        continue;
                    }

                    // An indexed property throws here because no index is passed, and the catch
                    // below logs it and moves on.
                    object_ = project.GetType().GetProperty(property.Name)?.GetValue(project, null);
                    {
                        result.Add(new ProjectProperty
                        {
                            Name = property.Name,
                            Value = object_?.ToString() ?? ""
                        });
                    }
                }
                catch (Exception ex)
                {
                    // A property that fails is logged and left out, and the loop continues. Any
                    // element entries already added for it stay in the result.
                    Log.Error(@"pwise.aawindms.ConnectIntegration.Ui", typeof(ProjectProperties), $@"Unable to get property '{property.Name}'. Exception: {ex.Message}.", @"Create", 153);
                }
            }

            // string.CompareTo orders culture-sensitively. List.Sort is not stable, so several
            // entries that share one compound name keep no fixed order among themselves.
            result.Sort(delegate (ProjectProperty property1, ProjectProperty property2)
            {
                return property1.Name.CompareTo(property2.Name);
            });

            return result;
        }

        /// <summary>
        /// Returns a new list on each call, so callers can add entries without affecting later
        /// calls. Dotted entries are compared against the compound element names that Create
        /// builds.
        /// </summary>
        public static List<string> GetDefaultPropertyIgnoreList()
        {
            var result = new List<string>
            {
                "Id",
                "Geography",
                "InheritPermissions",
                "Tags",
                "OriginalCreatedDateTime",
                "Categories.ColorCode",
                "Categories.CreatedByUser",
                "Categories.CreatedDate",
                "Categories.Description",
                "Categories.Id",
                "Categories.IsSystemDefined",
                "Categories.ModifiedByUser",
                "Categories.ModifiedDate",
                "Categories.Name",
                "Categories.ProjectCategoryDictionaryId",
                "Stages.FileTransferEnabled",
                "Stages.Id",
                "Stages.IsSystemDefined",
                "Stages.ProjectId",
                "Status.FileTransferEnabled",
                "Status.Description",
                "Status.Id",
                "Status.IsSystemDefined",
                "Status.ProjectId"
            };
                return result;
        }
    }
}
