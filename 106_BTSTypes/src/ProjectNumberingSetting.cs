using System;
using WSGSharp;
using BRIRIBEX.Model.Enum;

namespace BTSTypes
{
    public class ProjectNumberingSetting : BtsEntity
    {
        /// <summary>
        /// Gets or sets the custom prefix for Package numbering.
        /// </summary>
        public string? CodePrefixTemplate { get; set; }

        /// <summary>
        /// Gets or sets the type.
        /// </summary>
        public ProjectNumberingSettingType Type { get; set; }

        /// <summary>
        /// Gets or sets the Visibility flag.
        /// </summary>
        public bool IsVisible { get; set; }

        /// <summary>
        /// Gets or sets (nullable) subtype Id.
        /// </summary>
        public Guid? SubtypeId { get; set; }

        /// <summary>
        /// Get or set the owning Project for this ProjectNumberingSetting.
        /// </summary>
        [RelatedClass("Proj_ProjNumSet", "Proj", Direction.Backward)]
        public Project? Project { get; set; }
    }

    /// <summary>
    /// ProjectNumberingSettingClass.
    /// </summary>
    public class ProjectNumberingSettingClass : GetUpdateClass<ProjectNumberingSetting>, IProjectNumberingSettingClass
    {
        /// <summary>
        /// Construct an instance of ProjectNumberingSettingClass.
        /// </summary>
        public ProjectNumberingSettingClass(Client client, string className) : base(client, className)
        {
        }
    }
}
