using PQView.Core.Config;
using PQView.Core.Logger;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading;

namespace PQView.Core.Localization
{
    /// <summary>   
    /// Localize is a collection of static functions used to support application localization.
    /// 
    /// The callers should implement the ILocalizationSource interface, they may choose csv file based, or
    /// they may maintain the list of translations in a database or other storage, as long as 
    /// they implement LocalizationSource.LoadTranslatedStrings.
    /// </summary>
    public class Localize
    {
        // These concern the static variables.  Using 'lock' temporarily to prevent access to variables
        // CurrentUICulture, m_Source, and Translations.
        // - CurrentUICultureGet - function to get the value of Localize.CurrentUICulture
        // - CurrentUICultureSet - function to set the value of Localize.CurrentUICulture
        // - m_Lock - variable used to lock access to related objects (temporarily)
        // - m_Source - internal variable which stores teh localization source object
        // - RequiredModules - this list stores modules requested to be included via Localize.IncludeModule
        // - LoadedModules - this list stores modules already processed and loaded
        // - Translations - This is the internal Translations object, keyed by culture name, which
        //      contains Dictionary objects, keyed by base key strings
        // - TranslationErrorLog - this is where this object writes error strings about missing translations.
        //      use Localize.TranslationErrorLog = (...) to assign function to get strings logged.
        public static Func<CultureInfo> CurrentUICultureGet = null;
        public static Action< CultureInfo > CurrentUICultureSet = null;
        /// <summary>
        /// The culture is resolved in this order: the CurrentUICultureGet callback, then the
        /// "Localize_CurrentUICulture" preferences entry, then the thread's UI culture. A null
        /// result at any step falls through, so reads never return null unless the thread's culture
        /// is null.
        /// </summary>
        protected static CultureInfo CurrentUICulture
        {
            get
            {
                CultureInfo culture = null;

                // First use the callback to Get the CultureInfo (typically stored in the Preferences)
                if (CurrentUICultureGet != null)
                    culture = CurrentUICultureGet();
                // Second, try to get it from PreferencesContext
                else
                    culture = PreferencesContext.GetObject("Localize_CurrentUICulture") as CultureInfo;

                // Default: use existing UICulture
                if (culture == null)
                    return Thread.CurrentThread.CurrentUICulture;
                else
                    return culture;
            }
            // Setting the culture stores it through the callback or preferences and also applies
            // it to the current thread. This keeps the fallback read and any thread-based
            // formatting in agreement with the stored value.
            set
            {
                // Store the CultureInfo
                if (CurrentUICultureSet != null)
                    CurrentUICultureSet(value);
                // Store the CultureInfo (in PreferencesContext by default)
                else
                    PreferencesContext.SetObject("Localize_CurrentUICulture", value);

                // Also set it
                Thread.CurrentThread.CurrentUICulture = value;
            }
        }

        protected static object m_Lock;
        protected static ILocalizationSource m_Source = null;

        // RequiredModules is a list of all modules requested to be loaded.
        // LoadedModules is a list of all modules loaded.
        // Translations is a dictionary containing dictionaries, keyed by culture, then culture specific values.
        protected static List<string> RequiredModules;                     // Always send "" to LoadModuleData
        protected static Dictionary<string, List<string>> LoadedModules;
        protected static Dictionary<string, Dictionary<string, string>> Translations;

        // Get or set the LocalizationSource object
        public static ILocalizationSource LocalizationSource
        {
            get
            {
                // This is a double-checked lazy creation. The outer test skips the lock once a
                // source exists. The inner test stops two threads that both passed the outer test
                // from each creating a CSV source.
                if (m_Source == null)
                {
                    lock (m_Lock)
                    {
                        if (m_Source == null)
                        {
                            m_Source = new CSVFileLocalizationSource();
                        }
                    }
                }
                return m_Source;
            }
            set
            {
                // A null assignment is ignored, so once a source is set it can only be replaced,
                // never cleared.
                lock (m_Lock)
                {
                    if (value != null)
                    {
                        m_Source = value;
                    }
                }
            }

        }

        // The TranslationErrorLog is an object where we log Translation errors (not where we log
        // the standard translations.  It's intended mostly as a tool to determine where the 
        // application might need additional translations. To revert to standard behavior, which is
        // to use the original text passed to the Translate function, set this function to null.
        public static Action<string,string,string,string> TranslationErrorLog = null;

        /// <summary>
        /// Default value to use when a iLoc key can not be found.
        /// </summary>
        public static string DefaultErrorTranslation = "";

        /// <summary>
        /// Value to use when an empty iLoc value is found.
        /// </summary>
        public static string EmptyTranslationValue = "";

        /// <summary> Static initializer.</summary>
        static Localize()
        {
            // The lock object must exist before any other static member is touched, because
            // LocalizationSource locks on it.
            m_Lock = new object();
            Translations = new Dictionary< string, Dictionary< string, string > >();
            RequiredModules = new List<string>();
            LoadedModules = new Dictionary<string, List<string>>();
        }

        /// <summary>Request that the translations of a module be included.</summary>
        /// <param name="moduleName">Module to include.</param>
        /// <param name="caller">Object requesting the module.</param>
        /// <returns>True if the module was newly added.</returns>
        public static bool IncludeModule(string moduleName, object caller)
        {
            try
            {
                // Module names are compared case-insensitively, so "Main" and "main" count as one
                // module. A repeat request returns false and triggers no load.
                if (RequiredModules.Contains(moduleName, StringComparer.OrdinalIgnoreCase))
                    return false;

                // The caller is only written to the log. It plays no part in deciding whether the
                // module is loaded.
                Log.DeepDebug("Localize.IncludeModule('" + moduleName + "')", "TryIncludeModule requested by '" + caller + "'");
                // Add module to list of required modules
                RequiredModules.Add(moduleName);
                // Load another module
                UpdateLoadModules();
                return true;
            }
            catch (Exception ex)
            {
                Log.Error("Localize.IncludeModule('" + moduleName + "')", ex.Message);
            }
            // This is reached only when an exception was logged. The module may already have been
            // added to RequiredModules before the failure.
            return false;
        }

        /// <summary>Load the translations of required modules not yet loaded for the current culture.</summary>
        private static void UpdateLoadModules()
        {
            try
            {
                // - Check required modules against loaded modules
                // - Load module specific iLoc translations

                // Add global Module (blank) to required modules list if it is not already there
                List<string> scanRequiredModules = new List<string>(RequiredModules);
                // The copy leaves RequiredModules untouched. Removing and then re-adding "" makes
                // the global module always present exactly once and always loaded last, after
                // module-specific strings.
                if (scanRequiredModules.Contains(""))
                    scanRequiredModules.Remove("");
                scanRequiredModules.Add("");

                // Need on a non-English language.
                string culture = CurrentUICulture.Name;
                // The early return comes before any module is marked as loaded. A culture starting
                // with "en-us" records nothing, so a later switch to another culture still loads
                // every module. Other "en" cultures get past this point and are marked, but
                // LoadModuleData skips them.
                if (culture.ToLower().StartsWith("en-us"))
                    return;

                foreach (var module in scanRequiredModules)
                {
                    bool bLoad = false;
                    // First, test module entry
                    if (!LoadedModules.ContainsKey(module))
                    {
                        // A module/culture pair is recorded as loaded before LoadModuleData runs.
                        // If that load fails, the pair is not retried for the same culture.
                        LoadedModules[module] = new List<string>();
                        bLoad = true;
                    }

                    // Next, test culture entry for this module
                    if (!LoadedModules[module].Contains(culture))
                    {
                        LoadedModules[module].Add(culture);
                        bLoad = true;
                    }

                    // If this module/culture was not previously loaded
                    if (bLoad)
                    {
                        Log.DeepDebug("Localize.UpdateLoadModules('" + module + "')", "LoadModuleData...");
                        // Modules load one after another into the same per-culture dictionary.
                        // Because "" comes last, its entries are merged after the module entries.
                        LoadModuleData(module);
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>Load module specific data.</summary>
        /// <param name="module">Module being loaded</param>
        protected static void LoadModuleData(string module)
        {
            try
            {
                // Need on a non-English language.
                string culture = CurrentUICulture.Name;
                // Any culture whose name starts with "en" has no translation data, so Translate
                // returns keys unchanged for these cultures.
                if (culture.ToLower().StartsWith("en"))
                {
                    Log.DeepDebug("Localize.LoadModuleData('" + module + "')", "No translations for 'en' cultures");
                    return;
                }

                // Any existing dictionary for this culture is passed by ref, so each module's
                // strings are added to the culture's strings loaded so far. Null means the source
                // must create the dictionary.
                Dictionary<string, string> dictStrings = null;
                if (Translations.ContainsKey(culture))
                {
                    Log.DeepDebug("Localize.LoadModuleData('" + module + "')", "Existing moduleData structure loaded");
                    dictStrings = Translations[culture];
                }

                Log.DeepDebug("Localize.LoadModuleData('" + module + "')", "LoadTranslatedStrings('" +
                    Thread.CurrentThread.CurrentUICulture+ "','"+module+"'");

                LocalizationSource.LoadTranslatedStrings(module, CurrentUICulture, ref dictStrings, null);

                // The result is stored back even when the source swapped or left the reference
                // null. Translate treats a null entry as having no translations.
                Translations[culture] = dictStrings;
            }
            catch (Exception e)
            {
                Log.Error("Localize.LoadModuleData('" + module + "')", e.Message);
            }
        }

        /// <summary>Set the UI Culture - convenience function.</summary>
        /// <param name="ci">Culture being loaded</param>
        public static void SetCulture(CultureInfo ci)
        {
            try
            {
                // A null culture selects a writable clone of "en".
                if (ci == null)
                {
                    // Clone default "en" culture
                    CurrentUICulture = (CultureInfo)(new CultureInfo("en")).Clone();
                }
                else
                    CurrentUICulture = ci;
            }
            catch
            {
                // If setting fails, the fallback is the thread's formatting culture, not its UI
                // culture.
                CurrentUICulture = CultureInfo.CurrentCulture;

            }
            // Go update the set of loaded modules
            UpdateLoadModules();
        }

        /// <summary>Set the UI Culture - convenience function by string.</summary>
        /// <param name="culture">Culture being loaded</param>
        public static void SetCulture(string culture)
        {
            try
            {
                CultureInfo ci;
                try
                {
                    // Trim, make it lower or make it 'en' if it's blank
                    ci = (CultureInfo)CultureInfo.GetCultureInfo( culture.Trim() == ""? "en": culture.Trim().ToLower() ).Clone();
                }
                catch
                {
                    // Clone default English culture
                    ci = (CultureInfo)CultureInfo.GetCultureInfo("en").Clone();
                }

                CurrentUICulture = ci;
            }
            catch
            {
                // If storing the culture fails, the thread's formatting culture is used as a last
                // resort.
                CurrentUICulture = CultureInfo.CurrentCulture;

            }
            // Go update the set of loaded modules
            UpdateLoadModules();
        }

        /// <summary>
        /// Get cloned culture info object
        /// </summary>
        public static CultureInfo GetCultureInfo()
        {
            try
            {
                // A clone is returned so callers can change it without affecting the stored
                // culture. Null means the culture could not be read.
                return (CultureInfo)CurrentUICulture.Clone();
            }
            catch { }
            return null;
        }

        /// <summary>
        /// Translate a key for the given culture; the key itself is returned when no translation exists.
        /// </summary>  
        protected static string Translate(string key, string culture)
        {
            // TryGetValue overwrites ret, but every path that does not return a non-empty
            // translation ends by returning the key itself.
            var ret = key;
            try
            {
                // Lookup is skipped only for the exact name "en". Other English cultures reach the
                // dictionary lookup but find no entry, because nothing is loaded for them.
                if( culture != "en" && 
                    culture != "en" && 
                    Translations.ContainsKey( culture ) && 
                    Translations[ culture ] != null )
                {
                    if( Translations[ culture ].TryGetValue( key, out ret ) )
                    {
                        // An empty stored value is treated as missing. It is logged as
                        // "Translation empty" and the key is returned instead.
                        if( ret.Length > 0 )
                        {
                            return ret;
                        }
                        else if( TranslationErrorLog != null )
                            lock( TranslationErrorLog )
                                TranslationErrorLog( culture, key, ret, "Translation empty" );
                    }
                    else if( TranslationErrorLog != null )
                        lock( TranslationErrorLog )
                            TranslationErrorLog( culture, key, ret, "Translation not defined" );
                }
            }
            catch (Exception e)
            {
                Log.Error("Localization.Translate('" + culture + "','" + key + "')", e.ToString());
            }

            //If we get here for any reason, we provide the default (English) translation.
            return key;
        }

        public static string TranslateText(string key)
        {    
            return Translate(key, CurrentUICulture.Name);
        }

        /// <summary>
        /// Translate a key using the current UI culture.
        /// </summary>
        public static string Translate(string key)
        {
            return Translate(key, CurrentUICulture.Name);
        }

        #region GENERAL
        /// <summary>Get the list of culture names from the culture source.</summary>
        /// <returns>List of available cultures.</returns>
        public static List<string> AvailableCultures()
        {
            try
            {
                // Null means the source threw. This is different from an empty list, which means
                // the source reported no cultures.
                return LocalizationSource.AvailableCultures();
            }
            catch { }
            return null; ;
        }

        /// <summary>Get the list of native names of the available cultures.</summary>
        /// <returns>List of available cultures.</returns>
        public static List<string> AvailableCultureNamesOnly
        {
            get
            {
                try
                {
                    List<string> cnames = LocalizationSource.AvailableCultures();
                    if (cnames != null)
                    {
                        List<string> lcnames = new List<string>();
                        try
                        {
                            foreach (var cname in cnames)
                            {
                                try
                                {
                                    // Names that CultureInfo does not recognise are skipped
                                    // silently, so the result can be shorter than the source's
                                    // list.
                                    var b = new CultureInfo(cname);
                                    lcnames.Add(b.NativeName);
                                }
                                catch { }
                            }
                            return lcnames;
                        }
                        catch { }
                    }
                }
                catch { }
                return null;
            }
        }

        /// <summary>Get the available cultures, keyed by native name.</summary>
        /// <returns>Dictionary of available cultures.</returns>
        public static Dictionary<string,string> AvailableCultureNames
        {
            get
            {
                try
                {
                    List<string> cnames = LocalizationSource.AvailableCultures();
                    if (cnames != null)
                    {
                        Dictionary<string,string > lcnames = new Dictionary<string, string>();
                        try
                        {
                            foreach (var cname in cnames)
                            {
                                try
                                {
                                    var b = new CultureInfo(cname);
                                    // When two culture names share a native name, the later one in
                                    // the source's list wins.
                                    lcnames[b.NativeName] = cname;
                                }
                                catch { }
                            }
                            return lcnames;
                        }
                        catch { }
                    }
                }
                catch { }
                return null;
            }
        }

        #endregion

        #region TIMESTAMPS and CULTURE FORMAT PATTERNS

        // Because getting cultures is expensive, static m_Formats is initialized to null so we
        // can use it as a check for whether or not the patterns have already been computed
        // and populated.
        private static List< string > m_Formats = null;

        /// <summary>
        /// Enumerate all CultureInfo.DataTimeFormat patterns.
        /// </summary>
        /// <param name="containing">String which must be present in the pattern to use it.</param>
        /// <param name="notContaining">String which must not be present in the pattern to use it.</param>
        /// <param name="momentJSencode">Convert patterns to MomentJS formats?</param>
        /// <returns></returns>
        public static List<string> GetAllCultureInfoPatterns( string containing = "", string notContaining = "", bool momentJSencode = false )
        {
            // The full pattern list from every culture is built once and cached. The containing
            // and notContaining filters are applied to the cached list on every call.
            if( m_Formats == null )
            {
                m_Formats = new List<string>();
                foreach( CultureInfo ci in CultureInfo.GetCultures( CultureTypes.AllCultures ) )
                {
                    foreach( string format in ci.DateTimeFormat.GetAllDateTimePatterns() )
                    {
                        m_Formats.Add( format );
                    }
                }
            }

            List<string> ret = new List<string>();
            // The empty entry gives callers a "no pattern" choice. Sorting keeps it first, since
            // an empty string sorts before any other.
            ret.Add("");

            foreach( string t in m_Formats )
            {
                // Both filters ignore case, so "D" also matches "d" and "h" also matches "H". For
                // example, "dd/MM/yyyy" passes the date filter ("D" present, no "h"), while
                // "HH:mm" is a time pattern.
                if( containing == "" || t.ToLower().Contains( containing.ToLower() ) )
                {
                    if( notContaining == "" || !t.ToLower().Contains( notContaining.ToLower() ) )
                    {
                        string val;
                        if( momentJSencode )
                            val = PQViewCultureInfo.MomentJSEncodeDatetimePattern( t );
                        else
                            val = t;

                        // Different cultures often share a pattern, and encoding can map several
                        // patterns to one value. This check removes duplicates.
                        if( !ret.Contains( val ) )
                            ret.Add( val );
                    }
                }
            }
            ret.Sort();
            return ret;
        }

        /// <summary>
        /// Get all unique Timestamp patterns
        /// </summary>
        /// <param name="momentJSencode">Translate for MementJS conventions (else CultureInfo).</param>
        /// <returns>List of Timestamp patterns (&lt;EMPTY&gt; always appears in the list!).</returns>
        public static List<string> GetAllTimestampPatterns( bool momentJSencode = false )
        {
            List<string> patterns = GetAllCultureInfoPatterns("","", momentJSencode);
            List<string> ret = new List<string>();
            ret.Add("");
            foreach( string pattern in patterns )
            {
                string newPattern = pattern;
                // These checks are case-sensitive. A pattern qualifies only if it contains a day,
                // month and year token (D, M, Y in MomentJS; d, M, y in .NET), some hour token and
                // a seconds token.
                if( pattern.Contains( momentJSencode ? "D" : "d" ) && pattern.Contains( "M" ) && pattern.Contains( momentJSencode ? "Y" : "y" ) )
                {
                    if( pattern.Contains( "h" ) || pattern.Contains( "H" ) )
                        if( pattern.Contains( "s" ) )
                    {
                        // Fractional seconds are added only when the pattern has none already.
                        // With encoding, ".S" marks existing fractions; without encoding, ".f" or
                        // ".F" does. For example, "HH:mm:ss" becomes "HH:mm:ss.SSSS" (MomentJS) or
                        // "HH:mm:ss.ffff" (.NET).
                        if( !momentJSencode || !pattern.Contains(".S") )
                            if( momentJSencode || (!pattern.Contains( ".f" ) && !pattern.Contains( ".F" ) ) )
                                newPattern = pattern.Replace( "ss", momentJSencode ? "ss.SSSS" : "ss.ffff" );
                        ret.Add( newPattern );
                    }
                }
            }
            return ret;
        }

        /// <summary>
        /// Get all unique DateTime patterns.
        /// </summary>
        /// <param name="momentJSencode">Translate for MementJS conventions (else CultureInfo).</param>
        /// <returns>List of DateTime patterns (&lt;EMPTY&gt; always appears in the list!).</returns>
        public static List<string> GetAllDateTimePatterns( bool momentJSencode = false )
        {
            // This is the unfiltered, de-duplicated list, with the empty entry first.
            return GetAllCultureInfoPatterns("", "", momentJSencode);
        }

        /// <summary>
        /// Get all unique Date patterns.
        /// </summary>
        /// <param name="momentJSencode">Translate for MementJS conventions (else CultureInfo).</param>    
        /// <returns>List of Date patterns (&lt;EMPTY&gt; always appears in the list!).</returns>
        public static List<string> GetAllDatePatterns(bool momentJSencode = false)
        {
            // Date patterns contain a day token and no hour token of either case.
            return GetAllCultureInfoPatterns("D", "h", momentJSencode);
        }

        /// <summary>
        /// Get all unique Time patterns
        /// </summary>
        /// <param name="momentJSencode">Translate for MementJS conventions (else CultureInfo).</param>
        /// <returns>List of Time patterns (&lt;EMPTY&gt; always appears in the list!).</returns>
        public static List<string> GetAllTimePatterns(bool momentJSencode = false)
        {
            // Time patterns contain an hour token and no day token of either case.
            return GetAllCultureInfoPatterns("h", "D", momentJSencode);
        }

        /// <summary>
        /// Convert a DateTime object to the current UI culture's DateTimeFormat.ShortDatePattern
        /// </summary>
        /// <param name="d">DateTime object.</param>
        /// <returns>DateTime object rendered according to current UI culture.</returns>
        public static String ToShortDateString(DateTime d)
        {
            // The culture comes from PQViewPreferences.GetCultureInfo, not from this class's
            // CurrentUICulture. The same applies to the other formatting helpers below.
            var c = PQViewPreferences.GetCultureInfo();
            return d.ToString(c.DateTimeFormat.ShortDatePattern, c);
        }

        /// <summary>
        /// Convert a DateTime object to the current UI culture's DateTimeFormat.LongDatePattern
        /// </summary>
        /// <param name="d">DateTime object.</param>
        /// <returns>DateTime object rendered according to current UI culture.</returns>
        public static String ToLongDateString(DateTime d)
        {
            var c = PQViewPreferences.GetCultureInfo();
            return d.ToString(c.DateTimeFormat.LongDatePattern, c);
        }

        /// <summary>
        /// Convert a DateTime object to the current UI culture's DateTimeFormat.ShortTimePattern
        /// </summary>
        /// <param name="d">DateTime object.</param>
        /// <returns>DateTime object rendered according to current UI culture.</returns>
        public static String ToShortTimeString(DateTime d)
        {
            var c = PQViewPreferences.GetCultureInfo();
            return d.ToString(c.DateTimeFormat.ShortTimePattern, c);
        }

        /// <summary>
        /// Convert a DateTime object to the current UI culture's DateTimeFormat.LongTimePattern
        /// </summary>
        /// <param name="d">DateTime object.</param>
        /// <returns>DateTime object rendered according to current UI culture.</returns>
        public static String ToLongTimeString(DateTime d)
        {
            var c = PQViewPreferences.GetCultureInfo();
            return d.ToString(c.DateTimeFormat.LongTimePattern, c);
        }

        /// <summary>
        /// Convert a DateTime object to the current UI culture's DateTimeFormat.FullDateTimePattern
        /// </summary>
        /// <param name="d">DateTime object.</param>
        /// <returns>DateTime object rendered according to current UI culture.</returns>
        public static String ToTimestamp(DateTime d)
        {
            var c = PQViewPreferences.GetCultureInfo();
            return d.ToString(c.DateTimeFormat.FullDateTimePattern, c);
        }

        #endregion
    }
}
