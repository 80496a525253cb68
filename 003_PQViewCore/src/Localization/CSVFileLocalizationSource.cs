/*
 * Supplies translated UI strings from semicolon-separated files named Strings[_module]_culture.csv
 * in one localization folder. The constructor fixes that folder once. AvailableCultures scans the
 * folder for culture suffixes. LoadTranslatedStrings builds the file name for a module and
 * culture, falls back from a region-specific culture to its neutral part, and merges the rows read
 * by Utils.LoadDictionaryFile into the caller's dictionary. ModuleLocations maps each requested
 * module to its folder and gets the default folder the first time a module is asked for.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace PQView.Core.Localization
{
    public class CSVFileLocalizationSource : ILocalizationSource
    {
        private string m_ProgramDataFolder;
        /// <summary>
        /// Maps a module name to the folder holding its string files; LoadTranslatedStrings adds
        /// entries as modules are requested and nothing removes them.
        /// </summary>
        private Dictionary<string, string> ModuleLocations;

        public CSVFileLocalizationSource() : this("")
        {
        }
        public CSVFileLocalizationSource(string ProgramDataFolder)
        {
            // A blank or nonexistent folder falls back to a fixed subfolder of the machine-wide
            // application data folder, so the default constructor's empty string always lands
            // there.
            if ((ProgramDataFolder.Trim() == "") || (!System.IO.Directory.Exists(ProgramDataFolder)))
            {
                m_ProgramDataFolder = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + @"\PQView4\Localization";
            }
            else
            {
                m_ProgramDataFolder = ProgramDataFolder;
            }

            ModuleLocations = new Dictionary<string, string>();
        }

        public void SetParameters(string parameters)
        {
        }

        public List<string> AvailableCultures()
        {
            List<string> cultures = new List<string>();

            // "en" is always listed first, whether or not a file for it exists, and the Contains
            // check below keeps it from being added twice.
            cultures.Add("en");

            // Any I/O error ends the scan silently and returns the cultures found so far.
            try
            {
                string folder = "";
                folder = m_ProgramDataFolder;


                if (System.IO.Directory.Exists(folder))
                {
                    // Matches an underscore, a two-letter lowercase language, an optional dash
                    // with two or three uppercase region letters, and then csv. For
                    // Strings_de-AT.csv the match is _de-AT.csv, which becomes de-AT once the
                    // underscore and extension are removed.
                    System.Text.RegularExpressions.Regex format = new System.Text.RegularExpressions.Regex(@"_([a-z]{2})((-)([A-Z]{2,3})){0,1}.(csv)");

                    foreach (string filePath in System.IO.Directory.EnumerateFiles(folder, "Strings_*.csv"))
                    {
                        if (format.IsMatch(filePath))
                        {
                            string cultureName = format.Match(filePath).Value.Replace("_", "").Replace(".csv", "");

                            if (!cultures.Contains(cultureName))
                            {
                                cultures.Add(cultureName);
                            }
                        }
                    }
                }
            }
            catch
            {

            }


            return cultures;
        }

        public bool LoadTranslatedStrings(string module, System.Globalization.CultureInfo culture, ref Dictionary<string, string> results, object caller = null)
        {
            try
            {
                if (culture.Name.ToLower().StartsWith("en"))
                {
                    Logger.Log.DeepDebug("CSVFileLocalizationSource.LoadTranslatedStrings('" + module + "','" + culture.Name + "')", "Skip loading for en* cultures.");
                }

                if (!ModuleLocations.ContainsKey(module))
                {
                    Logger.Log.DeepDebug("CSVFileLocalizationSource.LoadTranslatedStrings('" + module + "','" + culture.Name + "')", "Default location used");
                    // A module with no registered folder gets the default one here, so later calls
                    // for it reuse that folder.
                    ModuleLocations[module] = m_ProgramDataFolder;
                }
            }
            catch
            {
                return false;
            }


            try
            {
                if ((!ModuleLocations.ContainsKey(module)) && (module != ""))
                {
                    Logger.Log.DeepDebug("CSVFileLocalizationSource.LoadTranslatedStrings('" + module + "','" + culture.Name + "')", "No location found! Returning null");
                    return false;
                }
                else
                {
                    // Example: module "Main Menu" with culture de-AT gives
                    // <folder>\Strings_MainMenu_de-AT.csv, while an empty or blank module gives
                    // <folder>\Strings_de-AT.csv.
                    string sFile = ModuleLocations[module] + @"\Strings";
                    if (module.Trim() != "")
                    {
                        sFile = sFile + "_" + Utils.AlphaNumeric(module);
                    }
                    sFile = sFile + "_" + culture.Name + ".csv";

                    Logger.Log.DeepDebug("CSVFileLocalizationSource.LoadTranslatedStrings('" + module + "','" + culture.Name + "')", "Looking for '" + sFile + "'...");

                    if (!System.IO.File.Exists(sFile))
                    {
                        // When the exact culture file is missing, the name is cut at the last dash
                        // to try the neutral culture, so Strings_MainMenu_de-AT.csv becomes
                        // Strings_MainMenu_de.csv.
                        if (sFile.LastIndexOf("-") > 0)
                        {
                            sFile = sFile.Substring(0, sFile.LastIndexOf("-")) + ".csv";
                        }

                        Logger.Log.DeepDebug("CSVFileLocalizationSource.LoadTranslatedStrings('" + module + "','" + culture.Name + "')", "File not found! Looking for '" + sFile + "'...");

                        if (!System.IO.File.Exists(sFile))
                        {
                            return false;
                        }
                    }

                    Logger.Log.DeepDebug("CSVFileLocalizationSource.LoadTranslatedStrings('" + module + "','" + culture.Name + "')", "LoadDictionaryFile('" + sFile + "')");
                    // Key is the second to last column and the value is the last, so extra leading
                    // columns are allowed. The file is read into its own dictionary and then added
                    // to the strings of the modules loaded before it.
                    Dictionary<string, string> loaded = null;
                    bool result = Core.Utils.LoadDictionaryFile(sFile, ref loaded, -2, -1, ';', 7000);
                    if ((result) && (loaded != null))
                    {
                        // A null results takes the loaded dictionary itself. Otherwise each row
                        // overwrites an existing key, so a module loaded later wins on duplicates.
                        if (results == null)
                            results = loaded;
                        else
                            foreach (var pair in loaded)
                                results[pair.Key] = pair.Value;

                        // The count logged here is the merged total, not only this file's rows.
                        Logger.Log.DeepDebug("CSVFileLocalizationSource.LoadTranslatedStrings('" + module + "','" + culture.Name + "')", "Dictionary file loaded (" + results.Count.ToString() + " records)");
                    }
                    else
                    {
                        Logger.Log.Warning("CSVFileLocalizationSource.LoadTranslatedStrings('" + module + "','" + culture.Name + "')", "Dictionary file loading failed!");
                    }
                    return result;
                }
            }
            catch (Exception exc)
            {
                // Exceptions are logged as errors and reported as false, and results keeps
                // whatever it held before.
                Logger.Log.Error("CSVFileLocalizationSource.LoadTranslatedStrings('" + module + "','" + culture.Name + "')", exc.Message);
            }
            return false;
        }

        public bool ImportTranslations(string module, string CultureInfo, IDictionary<string, string> values, bool forceOverwrite)
        {
            return false;
        }
    }
}
