/*
 * Flag set of copied project setting groups, one bit per member from 1 << 0 through 1 << 10.
 */
using System;

namespace BRIRIBEX.Model.Enum
{
    [Flags]
    public enum ProjectSettingsCopied
    {
        None = 0,
        AnswerReviewRequiredField = 1 << 0,
        AttributeTemplateSets = 1 << 1,
        Classifications = 1 << 2,
        CoverLetterTemplates = 1 << 3,
        Notifications = 1 << 4,
        /// <summary>
        /// Notifications | Numbering gives 16 + 32 = 48, the two bits together.
        /// </summary>
        Numbering = 1 << 5,
        ProjectWiseStorage = 1 << 6,
        PurposeTemplates = 1 << 7,
        SchedulingSettings = 1 << 8,
        PackageSubtypes = 1 << 9,
        EnhancedVisibility = 1 << 10
    }
}
