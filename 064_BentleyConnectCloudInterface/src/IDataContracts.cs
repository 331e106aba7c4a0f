using System;
using System.Collections.Generic;
using System.Net.Http;
using Bentley.Cloud.ThickClient.Util;

namespace Bentley.Connect.Cloud.Interface
{
    /// <summary>
    /// <para>The types of results returned by the service.</para>
    /// </summary>
    public enum ContentType
    {
        /// <summary>
        /// Communities content type
        /// </summary>
        Communities = 0,

        /// <summary>
        /// LEARN content type
        /// </summary>
        LEARN = 1,

        /// <summary>
        /// YouTube content type.
        /// </summary>
        YouTube = 2,

        /// <summary>
        /// Rapid feeds content type.
        /// </summary>
        RapidFeeds = 3,

        /// <summary>
        /// News content type.
        /// </summary>
        News = 4,

        /// <summary>
        /// Product documentation content type.
        /// </summary>
        ProductDocumentation = 5,

        /// <summary>
        /// Events content type.
        /// </summary>
        Events = 6,

        /// <summary>
        /// Proprietary content type.
        /// </summary>
        ProprietaryContent = 7,

        /// <summary>
        /// Yammer content type.
        /// </summary>
        YammerContent = 8,

        /// <summary>
        /// Beginner course type.
        /// </summary>
        Beginner = 9,

        /// <summary>
        /// Intermediate course type.
        /// </summary>
        Intermediate = 10,

        /// <summary>
        /// Advanced course type.
        /// </summary>
        Advanced = 11,

        /// <summary>
        /// Learning path course type.
        /// </summary>
        LearningPath = 12,

        /// <summary>
        /// Live courses course type.
        /// </summary>
        LiveCourses = 13,

        /// <summary>
        /// Project content type.
        /// </summary>
        Project = 14,

        /// <summary>
        /// Asset content type.
        /// </summary>
        Asset = 15
    }

    /// <summary>
    /// <para>The sub content types returned by the service.</para>
    /// </summary>
    public enum ContentSubType
    {
        /// <summary>
        /// None content sub type.
        /// </summary>
        None = 0,

        /// <summary>
        /// Self assigned content sub type.
        /// </summary>
        SelfAssigned = 1,

        /// <summary>
        /// Organization assigned content sub type.
        /// </summary>
        OrganizationAssigned = 2,

        /// <summary>
        /// Bentley assigned content sub type.
        /// </summary>
        BentleyAssigned = 3,

        /// <summary>
        /// Viewed content sub type.
        /// </summary>
        Viewed = 4,

        /// <summary>
        /// PDF document content type.
        /// </summary>
        PDFDocument = 5,

        /// <summary>
        /// CHM document content type.
        /// </summary>
        CHMDocument = 6,

        /// <summary>
        /// Forum content sub type.
        /// </summary>
        Forum = 7,

        /// <summary>
        /// Wiki content sub type.
        /// </summary>
        Wiki = 8,

        /// <summary>
        /// Idea content sub type.
        /// </summary>
        Idea = 9,

        /// <summary>
        /// My favorites content sub type.
        /// </summary>
        MyFavorites = 10,

        /// <summary>
        /// Recommended by others content sub type.
        /// </summary>
        RecommendByOthers = 11,

        /// <summary>
        /// Suggested trainings content sub type.
        /// </summary>
        SuggestedTrainings = 12,

        /// <summary>
        /// Ongoing trainings content sub type.
        /// </summary>
        OngoingTrainings = 13,

        /// <summary>
        /// Offline viewing content sub type.
        /// </summary>
        OfflineViewing = 14,

        /// <summary>
        /// Registered courses content sub type.
        /// </summary>
        RegisteredCourses = 15,

        /// <summary>
        /// Live webinars content sub type.
        /// </summary>
        LiveWebinars = 16,

        /// <summary>
        /// On demand webinars content sub type.
        /// </summary>
        OnDemandWebinars = 17,


        InstructorLedOnDemandTraining = 18
    }


    /// <summary>
    /// Interface for Advisor content items.
    /// </summary>
    public interface IAdvisorContentItem
    {
        /// <summary>
        /// Item identifier.
        /// </summary>
        string Id { get; }

        /// <summary>
        /// Sort order of the item.
        /// </summary>
        string SortOrder { get; }

        /// <summary>
        /// Type of this item.
        /// </summary>
        ContentType Type { get; }

        /// <summary>
        /// Sub-type of this item.
        /// </summary>
        ContentSubType SubType { get; }

        /// <summary>
        /// Setting type of this item.
        /// </summary>
        SettingType SettingType { get; }

        /// <summary>
        /// The title of the item.
        /// </summary>
        string Title { get; }

        /// <summary>
        /// The restricted title of the item.
        /// </summary>
        string RestrictedTitle { get; }

        /// <summary>
        /// The description of the item
        /// </summary>
        string Description { get; }

        /// <summary>
        /// The restricted description of the item.
        /// </summary>
        string RestrictedDescription { get; }

        /// <summary>
        /// Author of the item.
        /// </summary>
        string Author { get; }

        /// <summary>
        /// Date of item.
        /// </summary>
        DateTime Date { get; }

        /// <summary>
        /// Categories of item.
        /// </summary>
        List<string> Categories { get; }

        /// <summary>
        /// Relevant rating to item.
        /// </summary>
        double Relevance { get; }

        /// <summary>
        /// Views of item.
        /// </summary>
        string Views { get; }

        /// <summary>
        /// Course level of item.
        /// </summary>
        string CourseLevel { get; }

        /// <summary>
        /// Course level in int for comparisons.
        /// </summary>
        int CourseLevelInt { get; }
    }
}
