using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
namespace Bentley.Connect.Cloud.Interface
{
    /// <summary>
    /// <para>Provides access to the facitilites for the Project Advisor Cloud service.</para>
    /// </summary>
    [ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IAdvisorServiceConnector : ICloudServiceConnector, IDisposable
    {
        /// <summary>
        /// Gets the list of learn search results based on query, product id, language and date. 
        /// </summary>
        /// <param name="query">Query</param>
        /// <param name="language">Language</param>
        /// <param name="productIds">ProductIds</param>
        /// <returns>List of learn search results</returns>
        Task<List<ILearnItem>> GetLearnSearchResults(string query, string language, List<int> productIds);

        /// <summary>
        /// Gets the list of communites search results based on query, language and date.
        /// </summary>
        /// <param name="query">Query</param>
        /// <returns>List of communites search results</returns>
        Task<List<ICommunitiesItem>> GetCommunitiesSearchResults(string query);

        /// <summary>
        /// Gets the list of YouTube search results based on query and date.
        /// </summary>
        /// <param name="query">Query</param>
        /// <param name="productIds">ProductIds</param>
        /// <returns>List of YouTube search results</returns>
        Task<List<IYouTubeItem>> GetYoutubeSearchResults(string query, List<int> productIds);


        /// <summary>
        /// Gets the list of events search results based on query, language and date.
        /// </summary>
        /// <param name="query">Query</param>
        /// <param name="language">language</param>
        /// <returns>List of event search results</returns>
        Task<List<IEventItem>> GetEventsSearchResults(string query, string language);
    }

    public interface ILearnItem : IAdvisorContentItem
    {
        /// <summary>
        /// Last updated date.
        /// </summary>
        string LastUpdatedDate { get; }

        /// <summary>
        /// Parent course id.
        /// </summary>
        string ParentCourseID { get; }

        /// <summary>
        /// Course URL.
        /// </summary>
        string CourseURL { get; }

        /// <summary>
        /// Primary product.
        /// </summary>
        string PrimaryProduct { get; }

        /// <summary>
        /// Product Id.
        /// </summary>
        string ProductID { get; }

        /// <summary>
        /// Release date.
        /// </summary>
        string ReleaseDate { get; }

        /// <summary>
        /// Language.
        /// </summary>
        string Language { get; }

        /// <summary>
        /// Generation.
        /// </summary>
        string Generation { get; }

        /// <summary>
        /// Course id.
        /// </summary>
        string CourseID { get; }

        /// <summary>
        /// Release label.
        /// </summary>
        string ReleaseLabel { get; }

        /// <summary>
        /// Delivery type.
        /// </summary>
        string DeliveryType { get; }

        /// <summary>
        /// Course type.
        /// </summary>
        string CourseType { get; }

        /// <summary>
        /// Duration.
        /// </summary>
        string Duration { get; }

        /// <summary>
        /// Version.
        /// </summary>
        object _version_ { get; }

        /// <summary>
        /// Skills taught.
        /// </summary>
        string SkillsTaught { get; }
    }

    public interface ICommunitiesItem : IAdvisorContentItem
    {
        /// <summary>
        /// Creator of community.
        /// </summary>
        string Creator { get; }

        /// <summary>
        /// Link of community.
        /// </summary>
        string Link { get; }

        /// <summary>
        /// Published date.
        /// </summary>
        string PubDate { get; }

        /// <summary>
        /// Guid of community.
        /// </summary>
        string Guid { get; }
    }

    public interface IYouTubeItem : IAdvisorContentItem
    {
        /// <summary>
        /// MP4 download URL.
        /// </summary>
        string MP4URL { get; }

        /// <summary>
        /// Video id.
        /// </summary>
        string VideoId { get; }

        /// <summary>
        /// Published date.
        /// </summary>
        string PublishedDate { get; }
    }

    public interface IEventItem : IAdvisorContentItem
    {
        /// <summary>
        /// Event link.
        /// </summary>
        string EventLink { get; }

        /// <summary>
        /// Language.
        /// </summary>
        string Language { get; }

        /// <summary>
        /// EventType.
        /// </summary>
        string EventType { get; }

        /// <summary>
        /// CourseType.
        /// </summary>
        string CourseType { get; }

        /// <summary>
        /// Brand.
        /// </summary>
        string Brand { get; }

        /// <summary>
        /// Country.
        /// </summary>
        string Country { get; }

        /// <summary>
        /// City.
        /// </summary>
        string City { get; }
    }
}
