/*
 * Builds, once per type in the static constructor, the table of AutoCAD products the bundle looks
 * for in the registry. The table pairs every one of six releases with every one of fourteen
 * languages, giving 84 entries in s_productList.
 */
using System.Collections.Generic;
using System.Linq;
using Microsoft.Win32;
using WixInstallBA;

namespace Bentley.ProjectWise.Bundle.Extensions
{
    partial class AutoCADAddinExtension  : IBeBootstrapperApplication
    {
        /// <summary>
        /// The AutoCAD releases and languages searched for: HKLM\SOFTWARE\Autodesk\AutoCAD\R&lt;build&gt;\ACAD-&lt;product&gt;:&lt;lang&gt;
        /// with its value AcadLocation.
        /// </summary>
        static AutoCADAddinExtension()
        {
            PATH = @"SOFTWARE\Autodesk\AutoCAD";
            ACAD_LOCATION = "AcadLocation";
            s_variableFormat = "AutoCAD{0}_FOUND";
            s_featureConditionVariableFormat = "AUTOCAD_{0}_FOUND";
            var releases = new Dictionary<int, string> { { 2019, "2001" }, { 2020, "3001" }, { 2021, "4101" }, { 2022, "5101" }, { 2023, "6101" }, { 2024, "7101" } };
            var languages = new Dictionary<int, string>
            {
                { 0x409, "ENU" }, { 0x407, "DEU" }, { 0x40C, "FRA" }, { 0x410, "ITA" }, { 0x40A, "ESP" }, { 0x411, "JPN" }, { 0x412, "KOR" },
                { 0x804, "CHS" }, { 0x404, "CHT" }, { 0x405, "CSY" }, { 0x40E, "HUN" }, { 0x415, "PLK" }, { 0x416, "PTB" }, { 0x419, "RUS" }
            };
            // This is a cross join: each release is combined with each language, with releases in
            // the outer loop.
            s_productList = (from release in releases
                             from language in languages
                             select new Entry
                             {
                                 // The language key is written as uppercase hex without leading
                                 // zeros. For example, 2019 with 0x409 gives ProductId "2001:409"
                                 // and Name "AutoCAD2019_ENU", and 0x40C gives "40C".
                                 ProductId = release.Value + ":" + language.Key.ToString("X"),
                                 Name = "AutoCAD" + release.Key + "_" + language.Value,
                                 Year = release.Key,
                                 Lang = language.Key,
                                 LangID = language.Key.ToString("X"),
                                 LangName = language.Value
                             }).ToArray();
        }

        public class Entry
        {
            public string ProductId { get; set; }
            public string Name { get; set; }
            public int Year { get; set; }

            public int Lang { get; set; }

            public string LangID { get; set; }

            public string LangName{get; set; }


        }
    }

}
