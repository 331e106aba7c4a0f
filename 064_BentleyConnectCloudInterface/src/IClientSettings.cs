namespace Bentley.Connect.Cloud.Interface
{
    /// <summary>
    /// <para>Defines the type of settings that can be retrieved from the SettingsService.</para>
    /// </summary>
    public enum SettingType
    {

        /// <summary>
        /// Knowledge Map Bentley type
        /// </summary>
        KnowledgeMapBentley = 0,

        /// <summary>
        /// Buddi list type
        /// </summary>
        BuddiList,

        /// <summary>
        /// Search relevance type
        /// </summary>
        SearchRelevance,

        /// <summary>
        /// Favorites type
        /// </summary>
        Favorites,

        /// <summary>
        /// User setting type
        /// </summary>
        UserSettings,

        /// <summary>
        /// Recommended by others type
        /// </summary>
        RecommendedByOthers,

        /// <summary>
        /// Knowledge map Bentley temporary setting type
        /// </summary>
        KnowledgeMapBentleyTemp,

        /// <summary>
        /// What's new tag type
        /// </summary>
        WhatsNewTag,

        /// <summary>
        /// CA key and IV type
        /// </summary>
        CAKeyAndIV,

        /// <summary>
        /// Recommended by others V2 type
        /// </summary>
        RecommendedByothersV2
    }

    public interface IClientSetting
    {
        string Name { get; }
        string Value { get; }
    }
}
