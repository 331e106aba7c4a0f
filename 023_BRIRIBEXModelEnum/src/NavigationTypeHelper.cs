/*
 * Translates the navigation, page, settings-tab and open-mode enums to and from lowercase strings,
 * using one private dictionary per enum. Enum-to-string lookups go through GetValue, which throws
 * KeyNotFoundException for unmapped members such as None. String-to-enum lookups go through
 * GetKey, which scans the values case-insensitively and throws InvalidOperationException when
 * nothing matches. The dictionaries are built once at type initialization, and this class only
 * reads them afterwards.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BRIRIBEX.Model.Enum
{
    public static class NavigationTypeHelper
    {
        #region Properties

        /// <summary>
        /// NavigationPackage.None is not a key, so None can neither be converted to text nor be
        /// returned by GetPackageType.
        /// </summary>
        private static Dictionary<NavigationPackage, string> PackageValues { get; } =
            new Dictionary<NavigationPackage, string>
            {
                {NavigationPackage.DraftTransmittal, "drafttransmittal"},
                {NavigationPackage.OutgoingTransmittal, "outgoingtransmittal"},
                {NavigationPackage.IncomingTransmittal, "incomingtransmittal"},
                {NavigationPackage.DraftRfi, "draftrfi"},
                {NavigationPackage.OutgoingRfi, "outgoingrfi"},
                {NavigationPackage.IncomingRfi, "incomingrfi"},
                {NavigationPackage.DraftCorrespondence, "draftcorrespondence"},
                {NavigationPackage.OutgoingCorrespondence, "outgoingcorrespondence"},
                {NavigationPackage.IncomingCorrespondence, "incomingcorrespondence"}
            };

        private static Dictionary<NavigationPage, string> PageValues { get; } = new Dictionary<NavigationPage, string>
        {
            {NavigationPage.PackageList, "packagelist"},
            {NavigationPage.Settings, "settings"}
        };

        /// <summary>
        /// Only GetSettingsTabType reads this map, so settings tabs convert from text but not back
        /// to it.
        /// </summary>
        private static Dictionary<NavigationSettingsTab, string> SettingsTabValues { get; } =
            new Dictionary<NavigationSettingsTab, string>
            {
                {NavigationSettingsTab.General, "general"},
                {NavigationSettingsTab.Identification, "identification"},
                {NavigationSettingsTab.Participants, "participants"},
                {NavigationSettingsTab.CoverLetters, "coverletters"},
                {NavigationSettingsTab.Purposes, "purposes"},
                {NavigationSettingsTab.Attributes, "attributes"},
                {NavigationSettingsTab.Scheduling, "scheduling"},
                {NavigationSettingsTab.DxMatrix, "dxmatrix"},
                {NavigationSettingsTab.Storage, "storage"},
                {NavigationSettingsTab.Notifications, "notifications"}
            };

        /// <summary>
        /// Only ResponsesTab and MyResponsesTab have strings here, so converting any other
        /// PackageOpenMode value throws.
        /// </summary>
        private static Dictionary<PackageOpenMode, string> PackageOpenModeValues { get; } =
            new Dictionary<PackageOpenMode, string>
            {
                {PackageOpenMode.ResponsesTab, "responsestab"},
                {PackageOpenMode.MyResponsesTab, "myresponsestab"}
            };

        /// <summary>
        /// ItemOpenMode.None is left out, so converting it throws and text never produces it.
        /// </summary>
        private static Dictionary<ItemOpenMode, string> ItemOpenModeValues { get; } =
            new Dictionary<ItemOpenMode, string>
            {
                {ItemOpenMode.Focus, "focus"},
                {ItemOpenMode.Markup, "markup"}
            };

        #endregion

        #region Methods

        public static string GetPackageValue(NavigationPackage type) => GetValue(PackageValues, type);

        public static NavigationPackage GetPackageType(string value) => GetKey(PackageValues, value);

        public static string GetPageValue(NavigationPage type) => GetValue(PageValues, type);

        public static NavigationPage GetPageType(string value) => GetKey(PageValues, value);

        public static NavigationSettingsTab GetSettingsTabType(string value) => GetKey(SettingsTabValues, value);

        public static string GetPackageOpenModeValue(PackageOpenMode type) => GetValue(PackageOpenModeValues, type);

        public static PackageOpenMode GetPackageOpenModeType(string value) => GetKey(PackageOpenModeValues, value);

        public static string GetItemOpenModeValue(ItemOpenMode type) => GetValue(ItemOpenModeValues, type);

        public static ItemOpenMode GetItemOpenModeType(string value) => GetKey(ItemOpenModeValues, value);

        /// <summary>
        /// The exception message embeds the dictionary's ToString, which prints its generic type
        /// name rather than its contents.
        /// </summary>
        private static string GetValue<T>(Dictionary<T, string> dict, T key)
            => dict.TryGetValue(key, out var value)
                ? value
                : throw new KeyNotFoundException($"Key '{key}' was not found in dictionary '{dict}'");

        /// <summary>
        /// A linear scan with InvariantCultureIgnoreCase, so "DraftRfi" and "DRAFTRFI" both give
        /// DraftRfi; a null or unknown string matches nothing, and First throws
        /// InvalidOperationException. Values must stay unique, because with duplicates the match
        /// would depend on the dictionary's enumeration order.
        /// </summary>
        private static T GetKey<T>(Dictionary<T, string> dict, string value)
            => dict.First(x => x.Value.Equals(value, StringComparison.InvariantCultureIgnoreCase)).Key;

        #endregion
    }
}
