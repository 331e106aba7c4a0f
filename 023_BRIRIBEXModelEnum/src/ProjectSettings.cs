/*
 * Flag set of project setting groups, one bit each from 1 to 128, combined with bitwise OR.
 */
using System;

namespace BRIRIBEX.Model.Enum
{
    [Flags]
    public enum ProjectSettings
    {
        None = 0,
        Attributes = 1,
        CoverLetterTemplates = 2,
        NotificationSettings = 4,
        /// <summary>
        /// Attributes | NumberingSettings gives 1 + 8 = 9.
        /// </summary>
        NumberingSettings = 8,
        PackageItemAttributeTemplatesSets = 16,
        PackagePurposeTemplates = 32,
        SchedulingSettings = 64,
        PackageSubtypes = 128
    }
}
