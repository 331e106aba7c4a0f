/*
 * Reports which Revit years are installed by setting bundle string variables from registry probes
 * when the engine starts detection. Register stores the engine and hooks DetectBegin. The handler
 * then picks the 64-bit or 32-bit machine registry view from the bundle's bitness and walks the
 * matching year table. For each year, the first probe whose value is a non-empty string marks that
 * year as found by setting two engine variables to "1". Variables are only ever set, never
 * cleared, so a year that is not found is left at whatever the engine already holds.
 */
using System.Collections.Generic;
using WixInstallBA;
using Microsoft.Tools.WindowsInstallerXml.Bootstrapper;

namespace Bentley.ProjectWise.Bundle.Extensions
{
    /// <summary>
    /// Bundle extension whose only entry point here is Register. Every later step runs from the
    /// DetectBegin event, so nothing happens until the engine raises it.
    /// </summary>
    class RevitAddinExtension : IBeBootstrapperApplication
    {
        /// <summary>
        /// Format for the first found-variable name, filled with the four-digit year key: 2021
        /// gives "Revit2021_FOUND".
        /// </summary>
        static string s_variableFormat = "Revit{0}_FOUND";
        /// <summary>
        /// Format for the second variable, which differs only in case and underscore: 2021 gives
        /// "REVIT_2021_FOUND".
        /// </summary>
        static string s_featureConditionVariableFormat = "REVIT_{0}_FOUND";
        /// <summary>
        /// Null until Register assigns it. The detection handler is subscribed in the same method,
        /// after the assignment, so the handler always sees a non-null engine when it is raised
        /// through that subscription.
        /// </summary>
        Engine m_engine = null;
        /// <summary>
        /// Year table for 32-bit bundles. Every year maps to an empty array, so the inner search
        /// loop never runs and no variable is set when this table is searched.
        /// </summary>
        static Dictionary<int, RegistryEntry[]> s_revitRegistryX86Keys = new Dictionary<int, RegistryEntry[]>()
        {
            {2019, new RegistryEntry[0] },
            {2020, new RegistryEntry[0] },
            {2021, new RegistryEntry[0] },
            {2022, new RegistryEntry[0] },
            {2023, new RegistryEntry[0] },
            {2024, new RegistryEntry[0] }
        };

        /// <summary>
        /// Year table for 64-bit bundles, keyed by year; each key becomes the number in both
        /// variable names. Every year lists 16 probes under SOFTWARE\Autodesk\Revit\&lt;year&gt;\,
        /// all reading the value named InstallationLocation. The search stops at the first probe
        /// that yields a non-empty string, so probe order changes only how many keys are opened,
        /// not the result. To cover a new year, add a key here with its probes; the variable names
        /// then follow automatically.
        /// </summary>
        static Dictionary<int, RegistryEntry[]> s_revitRegistryX64Keys = new Dictionary<int, RegistryEntry[]>()
        {
            {2019, new RegistryEntry[]
            {
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2019\REVIT-05:0804", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2019\REVIT-05:0404", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2019\REVIT-05:0405", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2019\REVIT-05:0407", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2019\REVIT-05:0409", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2019\REVIT-05:040A", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2019\REVIT-05:040C", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2019\REVIT-05:040E", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2019\REVIT-05:0410", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2019\REVIT-05:0411", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2019\REVIT-05:0412", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2019\REVIT-05:0415", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2019\REVIT-05:0416", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2019\REVIT-05:0419", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2019\REVIT-05:0000", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2019\REVIT-05:0809", Name = @"InstallationLocation" },
            }
            },
            {2020, new RegistryEntry[]
            {
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2020\REVIT-05:0804", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2020\REVIT-05:0404", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2020\REVIT-05:0405", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2020\REVIT-05:0407", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2020\REVIT-05:0409", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2020\REVIT-05:040A", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2020\REVIT-05:040C", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2020\REVIT-05:040E", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2020\REVIT-05:0410", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2020\REVIT-05:0411", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2020\REVIT-05:0412", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2020\REVIT-05:0415", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2020\REVIT-05:0416", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2020\REVIT-05:0419", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2020\REVIT-05:0000", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2020\REVIT-05:0809", Name = @"InstallationLocation" },
            }
            },
             {2021, new RegistryEntry[]
            {
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2021\REVIT-05:0804", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2021\REVIT-05:0404", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2021\REVIT-05:0405", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2021\REVIT-05:0407", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2021\REVIT-05:0409", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2021\REVIT-05:040A", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2021\REVIT-05:040C", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2021\REVIT-05:040E", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2021\REVIT-05:0410", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2021\REVIT-05:0411", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2021\REVIT-05:0412", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2021\REVIT-05:0415", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2021\REVIT-05:0416", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2021\REVIT-05:0419", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2021\REVIT-05:0000", Name = @"InstallationLocation" },
                new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2021\REVIT-05:0809", Name = @"InstallationLocation" },
            }
            },

			  {2022, new RegistryEntry[]
              {
                  new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2022\REVIT-05:0804", Name = @"InstallationLocation" },
                  new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2022\REVIT-05:0404", Name = @"InstallationLocation" },
                  new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2022\REVIT-05:0405", Name = @"InstallationLocation" },
                  new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2022\REVIT-05:0407", Name = @"InstallationLocation" },
                  new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2022\REVIT-05:0409", Name = @"InstallationLocation" },
                  new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2022\REVIT-05:040A", Name = @"InstallationLocation" },
                  new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2022\REVIT-05:040C", Name = @"InstallationLocation" },
                  new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2022\REVIT-05:040E", Name = @"InstallationLocation" },
                  new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2022\REVIT-05:0410", Name = @"InstallationLocation" },
                  new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2022\REVIT-05:0411", Name = @"InstallationLocation" },
                  new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2022\REVIT-05:0412", Name = @"InstallationLocation" },
                  new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2022\REVIT-05:0415", Name = @"InstallationLocation" },
                  new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2022\REVIT-05:0416", Name = @"InstallationLocation" },
                  new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2022\REVIT-05:0419", Name = @"InstallationLocation" },
                  new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2022\REVIT-05:0000", Name = @"InstallationLocation" },
                  new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2022\REVIT-05:0809", Name = @"InstallationLocation" },
              }
              },
			  {2023, new RegistryEntry[]
              {
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2023\REVIT-05:0804", Name = @"InstallationLocation" },
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2023\REVIT-05:0404", Name = @"InstallationLocation" },
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2023\REVIT-05:0405", Name = @"InstallationLocation" },
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2023\REVIT-05:0407", Name = @"InstallationLocation" },
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2023\REVIT-05:0409", Name = @"InstallationLocation" },
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2023\REVIT-05:040A", Name = @"InstallationLocation" },
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2023\REVIT-05:040C", Name = @"InstallationLocation" },
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2023\REVIT-05:040E", Name = @"InstallationLocation" },
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2023\REVIT-05:0410", Name = @"InstallationLocation" },
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2023\REVIT-05:0411", Name = @"InstallationLocation" },
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2023\REVIT-05:0412", Name = @"InstallationLocation" },
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2023\REVIT-05:0415", Name = @"InstallationLocation" },
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2023\REVIT-05:0416", Name = @"InstallationLocation" },
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2023\REVIT-05:0419", Name = @"InstallationLocation" },
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2023\REVIT-05:0000", Name = @"InstallationLocation" },
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2023\REVIT-05:0809", Name = @"InstallationLocation" },
               }
              },
              {2024, new RegistryEntry[]
              {
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2024\REVIT-05:0804", Name = @"InstallationLocation" },
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2024\REVIT-05:0404", Name = @"InstallationLocation" },
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2024\REVIT-05:0405", Name = @"InstallationLocation" },
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2024\REVIT-05:0407", Name = @"InstallationLocation" },
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2024\REVIT-05:0409", Name = @"InstallationLocation" },
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2024\REVIT-05:040A", Name = @"InstallationLocation" },
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2024\REVIT-05:040C", Name = @"InstallationLocation" },
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2024\REVIT-05:040E", Name = @"InstallationLocation" },
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2024\REVIT-05:0410", Name = @"InstallationLocation" },
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2024\REVIT-05:0411", Name = @"InstallationLocation" },
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2024\REVIT-05:0412", Name = @"InstallationLocation" },
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2024\REVIT-05:0415", Name = @"InstallationLocation" },
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2024\REVIT-05:0416", Name = @"InstallationLocation" },
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2024\REVIT-05:0419", Name = @"InstallationLocation" },
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2024\REVIT-05:0000", Name = @"InstallationLocation" },
                    new RegistryEntry { Key = @"SOFTWARE\Autodesk\Revit\2024\REVIT-05:0809", Name = @"InstallationLocation" },
               }
              }
        };

        /// <summary>
        /// Wires the extension into the bootstrapper: it caches the engine for logging and variable
        /// writes, then subscribes to detection. It must run before DetectBegin fires, or detection
        /// for this extension never starts.
        /// </summary>
        public void Register(BootstrapperApplication baApplication)
        {
            // Cached so the event handler and the search can log and write variables without
            // access to the application object.
            m_engine = baApplication.Engine;
            m_engine.Log(LogLevel.Standard, "Register Revit Addin Extension");
            // Detection is deferred to this event rather than done now. A second Register call on
            // the same instance would subscribe twice and make each detection run twice, which is
            // harmless because the writes only repeat "1".
            baApplication.DetectBegin += this.baApplication_DetectBegin;
        }

        /// <summary>
        /// Runs on every DetectBegin the engine raises, so a repeated detection pass searches the
        /// registry again and sets the same variables again.
        /// </summary>
        void baApplication_DetectBegin(object sender, DetectBeginEventArgs e)
        {
            m_engine.Log(LogLevel.Standard, "Detecting Revit...");
            DetectRevit();
        }

        /// <summary>
        /// Chooses the registry view and table together from the bundle's bitness: a 64-bit bundle
        /// searches the 64-bit machine view with the populated table, and a 32-bit bundle searches
        /// the 32-bit view with the empty table.
        /// </summary>
        void DetectRevit()
        {
            if (WixInstallBA.WixInstallBA.SetupModel.IsWin64Bundle)
                RevitRegistrySearch(RegistryKeyX.LocalMachine64, s_revitRegistryX64Keys);
            else
                RevitRegistrySearch(RegistryKeyX.LocalMachine32, s_revitRegistryX86Keys);
        }

        /// <summary>
        /// Probes every year in the table and marks each year that has at least one readable,
        /// non-empty install location. A year with no hit, or with an empty probe array, sets
        /// nothing. Years are handled independently, so any number of years can be marked in one
        /// pass.
        /// </summary>
        void RevitRegistrySearch(RegistryKeyX view, Dictionary<int, RegistryEntry[]> table)
        {
            // Skips the whole search on a null table or view. The cast to object makes the view
            // check a plain reference comparison, bypassing any equality operator RegistryKeyX may
            // define.
            if (table != null && (object)view != null)
            {
                // Dictionary enumeration order is not relied on here, because each year's outcome
                // does not depend on the other years.
                foreach (var pair in table)
                {
                    foreach (var item in pair.Value)
                    {
                        // A probe whose subkey cannot be opened gives a null key. The
                        // null-conditional on the next line then yields null, and a using block
                        // over a null reference disposes nothing. Each opened key is disposed
                        // before the next probe or the break.
                        using (var key = view.OpenSubKey(item.Key, REGOPTIONS.KEY_READ))
                        {
                            // The "as string" cast turns any non-string value into null, so a
                            // value of another type counts the same as a missing one. An empty
                            // string is also rejected by the check below.
                            string value = key?.GetValue(item.Name) as string;
                            if (!string.IsNullOrEmpty(value))
                            {
                                m_engine.Log(LogLevel.Standard, $"Detected Revit {pair.Key}");
                                SetVariableFound(pair.Key);
                                // Leaves only the inner probe loop, so the search goes on to the
                                // next year. For example, if probes succeed for 2022 and 2024,
                                // both years get their variables, and the remaining 2022 probes
                                // after the hit are never opened.
                                break;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Writes both variable names for one year. For version 2023, "Revit2023_FOUND" and
        /// "REVIT_2023_FOUND" are each set to the string "1". Calling it twice for the same year
        /// just writes the same values again.
        /// </summary>
        void SetVariableFound(int version)
        {
            m_engine.StringVariables[string.Format(s_variableFormat, version)] = "1";
            m_engine.StringVariables[string.Format(s_featureConditionVariableFormat, version)] = "1";
        }
    }


    /// <summary>
    /// One registry probe. Key is a subkey path relative to the root of the view being searched,
    /// and Name is the value read from that subkey.
    /// </summary>
    public class RegistryEntry
    {
        public string Key { get; set; }
        public string Name { get; set; }
        public bool Win64 { get; set; }
    }
}
