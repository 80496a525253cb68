/*
 * Holds layered configuration and derives a culture, a set of measurement units, a time zone and a
 * timestamp rule from it. Each instance keeps a chain of ConfigData layers and builds those
 * derived values lazily on first access. The static side keeps a process-wide default store and
 * per-system preferences merged onto a clone of the defaults. It also keeps per-session
 * preferences, stored in PreferencesContext under fixed string keys together with the current
 * system and session IDs, plus an optional time-limited cache. Defaults should be loaded before
 * system preferences, because each system entry starts from a clone of the default store. Most
 * failures are logged or swallowed and replaced by fallbacks such as culture "en" or
 * TimeZoneInfo.Local.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

using PQView.Core.Localization;

namespace PQView.Core.Config
{
    public class PQViewPreferences
    {

        /// <summary>
        /// Chooses which zone timestamps are shown in; Initalize reads it from
        /// Localization/LocalTimestamp as an integer, and an integer outside the three values is
        /// ignored.
        /// </summary>
        public enum MeasurementTimeZone
        {
            UTC,
            SiteTimeZone,
            UserTimeZone
        };

        #region Configuration setup

        /// <summary>
        /// Per-instance provider that LoadSerialized uses to turn non-ConfigData inputs into
        /// ConfigData; it stays null when the chain-only constructor is used.
        /// </summary>
        protected IPQViewConfigProvider m_ConfigProvider = null;

        public IPQViewConfigProvider ConfigProvider
        {
            get
            {
                return m_ConfigProvider;
            }

            set
            {
                // A null assignment is ignored, so a provider set earlier is kept.
                if(value != null)
                    m_ConfigProvider = value;
            }
        }

        /// <summary>
        /// Layered configuration all lookups read from; it stays null until a constructor,
        /// SetConfig or LoadSerialized supplies one, and every Init* helper returns null for a null
        /// chain.
        /// </summary>
        protected PQViewConfigChain m_Config = null;

        /// <summary>
        /// The culture, units and time zone below are rebuilt together by Initalize; a null culture
        /// or units value, or a null zone, makes the public accessor run Initalize again.
        /// </summary>
        protected PQViewCultureInfo m_CultureInfo = null;
        protected PQViewUnits mi_Units = null;
        protected TimeZoneInfo mi_tz = null;
        /// <summary>
        /// SiteTimeZone holds only until Initalize runs, which resets the rule to UserTimeZone
        /// unless the config names another defined value.
        /// </summary>
        protected MeasurementTimeZone mi_tzrule = MeasurementTimeZone.SiteTimeZone;

        /// <summary>
        /// Shared provider used by the static Load methods; DeserializeConfigData locks on it
        /// because every thread uses the same instance.
        /// </summary>
        protected static IPQViewConfigProvider ms_ConfigProvider = new PQViewConfigProviderURLString();

        #endregion

        #region Default settings store


        /// <summary>
        /// Process-wide defaults; written once by DefaultPreferencesSet and used as the lock object
        /// guarding itself.
        /// </summary>
        protected static ConfigData m_Preferences_Default = new ConfigData();
        /// <summary>
        /// Per-system preferences keyed by system ID, each a defaults clone with that system's
        /// overrides applied; the dictionary also serves as the lock for system lookups.
        /// </summary>
        protected static Dictionary<string, ConfigData> m_Preferences_System = new Dictionary<string, ConfigData>();
        /// <summary>
        /// Write-once fallback system ID used by SystemID when more than one system is registered.
        /// </summary>
        private static string m_DefaultSystemID = "";


        #endregion

        #region Session Cache

        /// <summary>
        /// Zero means unset; the SessionPreferencesCacheMaxAge getter then reports 600 seconds.
        /// </summary>
        private static double m_SessionPreferencesCacheMaxAge = 0;
        /// <summary>
        /// Session cache keyed by "system::session"; entries whose Updated time is older than the
        /// max age are dropped by ClearSessionCache.
        /// </summary>
        protected static Dictionary<string, PQViewPreferencesSession> m_SessionCache = new Dictionary<string, PQViewPreferencesSession>();

        #endregion

        #region Initialization methods

        /// <summary>
        /// Hook run each time session preferences are installed; if nothing assigns it first,
        /// InitPreferencesContext installs a default that sets the thread UI culture.
        /// </summary>
        public static Action<PQViewPreferences> PreferencesContext_Init;

        public PQViewPreferences()
        {
            // Only the provider is set; m_Config stays null until configuration is loaded.
            this.m_ConfigProvider = new PQViewConfigProviderURLString();
        }

        public PQViewPreferences(PQViewConfigChain prefs)
        {
            // Initalize is not called here; culture, units and zone are built on first access
            // through the accessors.
            this.m_Config = prefs;
        }

        public PQViewPreferences(IPQViewConfigProvider provider)
        {
            if (provider != null)
                this.m_ConfigProvider = provider;
            else
                this.m_ConfigProvider = new PQViewConfigProviderURLString();
        }

        /// <summary>
        /// Chaining to the parameterless constructor guarantees a provider exists before
        /// LoadSerialized calls it.
        /// </summary>
        public PQViewPreferences(object systemConfig, object userConfig)
            : this()
        {
            LoadSerialized(systemConfig, userConfig);
        }        

        public void SetConfig(ConfigData cfg)
        {
            try
            {
                // Wraps the single ConfigData as a one-layer chain and rebuilds every derived
                // value from it.
                this.m_Config = new PQViewConfigChain(cfg);
                Initalize();
            }
            catch
            {
                //Just consume - We need to get rid of exceptions here
            }
        }

        public void SetConfig(PQViewConfigChain cfg)
        {
            try
            {
                // A null chain is replaced by an empty one, so later lookups return their defaults
                // instead of failing.
                if (cfg == null)
                    this.m_Config = new PQViewConfigChain(new ConfigData());
                else
                    this.m_Config = cfg;

                Initalize();
            }
            catch
            {
                //Just consume - We need to get rid of exceptions here
            }
        }

        /// <summary>
        /// The system layer starts the chain and the user layer is appended only when it has at
        /// least one section. Inputs that are not already ConfigData are converted by the instance
        /// provider. Any exception leaves whatever state was reached and is swallowed.
        /// </summary>
        public void LoadSerialized(object systemConfig, object userConfig = null)
        {
            try
            {
                ConfigData sysCfg = null;
                ConfigData userCfg = null;

                // A ConfigData passed in is used as is; anything else, including null, goes
                // through the provider.
                if (systemConfig is ConfigData)
                    sysCfg = (ConfigData)systemConfig;
                else
                    sysCfg = this.m_ConfigProvider.GetConfigData(systemConfig);

                if (userConfig is ConfigData)
                    userCfg = (ConfigData)userConfig;
                else if(userConfig != null)
                    userCfg = this.m_ConfigProvider.GetConfigData(userConfig);

                m_Config = new PQViewConfigChain(sysCfg);
                // An empty user layer is skipped, so the chain keeps one layer and
                // SessionPreferencesSet(PQViewPreferences) later treats it as overrides rather
                // than as a finished multi-layer set.
                if (userCfg != null && userCfg.Sections.Count > 0)
                    m_Config.AddConfig(userCfg);

                Initalize();
            }
            catch
            {//Just consume - We need to get rid of exceptions here
            }
        }

        /// <summary>
        /// Builds a chain with data[0] as the first layer and appends the rest in array order. For
        /// example, three ConfigData items give a chain with ConfigCount 3.
        /// </summary>
        public void SetConfig(ConfigData[] data)
        {
            try
            {
                // Clearing the cached culture and units forces them to be rebuilt even if the
                // chain below is left unchanged.
                this.m_CultureInfo = null;
                this.mi_Units = null;

                // An empty array leaves the previous chain in place; Initalize then rebuilds from
                // it.
                if (data != null && data.Length > 0)
                    this.m_Config = new PQViewConfigChain(data[0]);

                for (int i = 1; i < data.Length; i++)
                    this.m_Config.AddConfig(data[i]);

                Initalize();
            }
            catch
            {//Just consume
            }
        }

        /// <summary>
        /// Recomputes culture, units, time zone and timestamp rule from the current chain; the
        /// accessors call it whenever their value is still null, so all four are refreshed
        /// together.
        /// </summary>
        protected void Initalize()
        {
            this.m_CultureInfo = InitCultureInfo(m_Config);
            this.mi_Units = InitUnits(m_Config);
            this.mi_tz = InitTimeZone(m_Config);

            string mitzrule = m_Config != null ? m_Config.GetValue("Localization", "LocalTimestamp", "") : "";
            try
            {
                // The rule defaults to UserTimeZone whenever the key is missing or invalid. For
                // example, "0" gives UTC, "2" gives UserTimeZone, and "" or "7" both stay
                // UserTimeZone.
                this.mi_tzrule = PQViewPreferences.MeasurementTimeZone.UserTimeZone;
                int tzruleval;
                if (mitzrule != "" &&
                    Int32.TryParse(mitzrule, out tzruleval) &&
                    Enum.IsDefined(typeof(MeasurementTimeZone), tzruleval))
                    this.mi_tzrule = (MeasurementTimeZone)tzruleval;
            }
            catch (Exception ex)
            {
                Core.Logger.Log.Warning(NSPQViewPreferences + ".Initalize", "Initialization of '" + mitzrule + "' MeasurementTimeZone rule failed: " + ex.ToString() + ". Site based timezone will be used");
            }
        }

        /// <summary>
        /// Copies every Localization key into a PQViewCultureInfo, with an empty string for any key
        /// that is absent; only Culture and CultureCalendar get derived defaults.
        /// </summary>
        protected static PQViewCultureInfo InitCultureInfo(PQViewConfigChain Config)
        {
            if (Config == null) return null;

            PQViewCultureInfo ci = new PQViewCultureInfo();

            try
            {
                ci.Culture = Config.GetValue("Localization", "Culture", "");
                // A missing culture becomes "en", which then also feeds the calendar default
                // below.
                if (ci.Culture == "") ci.Culture = "en";

                ci.CultureCalendar = Config.GetValue("Localization", "CultureCalendar", "");
                // The calendar culture inherits the main culture, and plain "en" is widened to
                // "en-US". For example, Culture "" gives "en" and calendar "en-US", while Culture
                // "de" with no calendar gives "de".
                if (ci.CultureCalendar == "")
                    ci.CultureCalendar = ci.Culture;
                if (ci.CultureCalendar == "en")
                    ci.CultureCalendar = "en-US";


                ci.CustomShortDateFormat = Config.GetValue("Localization", "ShortDateFormat", "");
                ci.CustomLongDateFormat = Config.GetValue("Localization", "LongDateFormat", "");
                ci.CustomShortTimeFormat = Config.GetValue("Localization", "ShortTimeFormat", "");
                ci.CustomLongTimeFormat = Config.GetValue("Localization", "LongTimeFormat", "");
                ci.CustomTimestampFormat = Config.GetValue("Localization", "TimestampFormat", "");

                ci.CustomFirstDayOfWeek = Config.GetValue("Localization", "FirstDayOfWeek", "");
                ci.CustomFirstWeekOfYear = Config.GetValue("Localization", "FirstWeekOfYear", "");
                ci.CustomWeekdays = Config.GetValue("Localization", "DayNames", "");
                ci.CustomAbbrWeekdays = Config.GetValue("Localization", "AbbrDayNames", "");
                ci.ShortestDayNames = Config.GetValue("Localization", "ShortestDayNames", "");
                ci.CustomMonths = Config.GetValue("Localization", "MonthNames", "");
                ci.CustomMonthGenitives = Config.GetValue("Localization", "MonthGenitives", "");
                ci.CustomAbbrMonths = Config.GetValue("Localization", "AbbrMonthNames", "");
                ci.CustomCalendar = Config.GetValue("Localization", "Calendar", "");

                ci.CustomCurrencyDecimalSeparator = Config.GetValue("Localization", "CurrencyDecimalSeparator", "");
                ci.CustomCurrencyGroupSeparator = Config.GetValue("Localization", "CurrencyGroupSeparator", "");
                ci.CustomCurrencyNegativePattern = Config.GetValue("Localization", "CurrencyNegativePattern", "");
                ci.CustomCurrencyPositivePattern = Config.GetValue("Localization", "CurrencyPositivePattern", "");
                ci.CustomCurrencySymbol = Config.GetValue("Localization", "CurrencySymbol", "");
                ci.CustomNegativeSign = Config.GetValue("Localization", "NegativeSign", "");
                ci.CustomNumberDecimalSeparator = Config.GetValue("Localization", "NumberDecimalSeparator", "");
                ci.CustomNumberDecimalDigits = Config.GetValue("Localization", "NumberDecimalDigits", "");
                ci.CustomNumberGroupSeparator = Config.GetValue("Localization", "NumberGroupSeparator", "");
                ci.CustomNumberNegativePattern = Config.GetValue("Localization", "NumberNegativePattern", "");
                ci.CustomNumberPositivePattern = Config.GetValue("Localization", "NumberPositivePattern", "");
                ci.CustomPercentDecimalSeparator = Config.GetValue("Localization", "PercentDecimalSeparator", "");
                ci.CustomPercentDecimalDigits = Config.GetValue("Localization", "PercentDecimalDigits", "");
                ci.CustomPercentGroupSeparator = Config.GetValue("Localization", "PercentGroupSeparator", "");
                ci.CustomPercentNegativePattern = Config.GetValue("Localization", "PercentNegativePattern", "");
                ci.CustomPercentPositivePattern = Config.GetValue("Localization", "PercentPositivePattern", "");
                ci.CustomPositiveSign = Config.GetValue("Localization", "PositiveSign", "");
            }
            catch(Exception ex)
            {
                // On error the partly filled object is still returned, so keys read before the
                // failure keep their values.
                Core.Logger.Log.Error(NSPQViewPreferences + ".InitCultureInfo", ex.ToString());
            }
            return ci;
        }

        /// <summary>
        /// Each Units key must parse as an integer that is a defined member of its enum; otherwise
        /// the field keeps its PQViewUnits default. For example, Voltage "99" with no such member
        /// leaves UnitVoltage unchanged.
        /// </summary>
        protected static PQViewUnits InitUnits(PQViewConfigChain Config)
        {
            if (Config == null) return null;

            PQViewUnits u = new PQViewUnits();
            try
            {
                int val = 0;
                if (Int32.TryParse(Config.GetValue("Units", "Voltage", ""), out val) &&
                    Enum.IsDefined(typeof(UnitsVoltage), val))
                    u.UnitVoltage = (UnitsVoltage)val;

                if (Int32.TryParse(Config.GetValue("Units", "Current", ""), out val) &&
                    Enum.IsDefined(typeof(UnitsCurrent), val))
                    u.UnitCurrent = (UnitsCurrent)val;

                if (Int32.TryParse(Config.GetValue("Units", "Power", ""), out val) &&
                    Enum.IsDefined(typeof(UnitsPower), val))
                    u.UnitPower = (UnitsPower)val;

                if (Int32.TryParse(Config.GetValue("Units", "Temperature", ""), out val) &&
                    Enum.IsDefined(typeof(UnitsTemperature), val))
                    u.UnitTemperature = (UnitsTemperature)val;
                
                if (Int32.TryParse(Config.GetValue("Units", "Frequency", ""), out val) &&
                    Enum.IsDefined(typeof(UnitsFrequency), val))
                    u.UnitFrequency = (UnitsFrequency)val;

                if (Int32.TryParse(Config.GetValue("Units", "Angle", ""), out val) &&
                    Enum.IsDefined(typeof(UnitsAngle), val))
                    u.UnitAngle = (UnitsAngle)val;

                if (Int32.TryParse(Config.GetValue("Units", "Date", ""), out val) &&
                    Enum.IsDefined(typeof(UnitsDate), val))
                    u.UnitDate = (UnitsDate)val;

                if (Int32.TryParse(Config.GetValue("Units", "Time", ""), out val) &&
                    Enum.IsDefined(typeof(UnitsTime), val))
                    u.UnitTime = (UnitsTime)val;

                if (Int32.TryParse(Config.GetValue("Units", "Impedance", ""), out val) &&
                    Enum.IsDefined(typeof(UnitsImpedance), val))
                    u.UnitImpedance = (UnitsImpedance)val;

            }
            catch (Exception ex)
            {
                // As with culture, units parsed before an exception are kept in the returned
                // object.
                Core.Logger.Log.Error(NSPQViewPreferences + ".InitUnits", ex.ToString());
            }

            return u;
        }

        /// <summary>
        /// Looks up the Localization/TimeZone id among the system zones; an empty id or a failed
        /// lookup falls back to TimeZoneInfo.Local, so the result is non-null whenever the chain
        /// is.
        /// </summary>
        protected static TimeZoneInfo InitTimeZone(PQViewConfigChain Config)
        {
            if (Config == null) return null;

            TimeZoneInfo tz = null;
            string tzs = Config.GetValue("Localization", "TimeZone", "");
            try
            {
                if (tzs != "")
                    tz = TimeZoneInfo.FindSystemTimeZoneById(tzs);
            }
            catch (Exception ex)
            {
                Core.Logger.Log.Warning(NSPQViewPreferences + ".InitTimeZone", "Initialization of '" + tzs + "' timezone failed: "+ex.ToString()+". System default zone will be used");
            }
            return tz ?? TimeZoneInfo.Local;
        }
        #endregion

        #region Preferences access methods

        /// <summary>
        /// Lazily initialises and returns the stored culture object; when there is no chain,
        /// Initalize leaves it null and a fresh "en" object is returned instead, which is not
        /// stored.
        /// </summary>
        public PQViewCultureInfo PQViewCultureInfo()
        {
            if (m_CultureInfo == null)
                Initalize();

            return m_CultureInfo ?? new PQViewCultureInfo() {
                Culture = "en"
            };
        }

        public System.Globalization.CultureInfo CultureInfo()
        {
            if (m_CultureInfo == null)
                Initalize();

            // Reuses the accessor above so the "en" fallback also applies here.
            return this.PQViewCultureInfo().GetCultureInfo();
        }

        public PQViewUnits PQViewUnits()
        {
            if (mi_Units == null)
                Initalize();

            // Without a chain, a default PQViewUnits is returned on every call and is not cached.
            return mi_Units ?? new PQViewUnits();
        }

        public TimeZoneInfo TimeZone()
        {
            if (mi_tz == null)
                Initalize();

            return mi_tz ?? TimeZoneInfo.Local;
        }

        /// <summary>
        /// No lazy initialisation here: before Initalize has run, this returns SiteTimeZone, the
        /// field default.
        /// </summary>
        public MeasurementTimeZone LocalTimeRule()
        {
            return mi_tzrule;
        }

        #endregion

        /// <summary>
        /// Runs the localization translator over every layer of the chain in place; null layers are
        /// skipped, and the derived culture and units are not rebuilt.
        /// </summary>
        public void Localize()
        {
            if (m_Config != null)
            {
                if(m_Config.m_iniData != null)
                    foreach (var localsect in m_Config.m_iniData)
                        if (localsect != null)
                            localsect.Localize(Core.Localization.Localize.TranslateText);
            }
        }

        #region Default settings management methods

        /// <summary>
        /// Static counterpart of ConfigProvider for the static Load methods; null assignments are
        /// ignored.
        /// </summary>
        public static IPQViewConfigProvider SConfigProvider
        {
            get
            {
                return ms_ConfigProvider;
            }
            set
            {
                if (value != null)
                    ms_ConfigProvider = value;
            }
        }

        /// <summary>
        /// Converts a serialized input through the shared provider under its lock; a null result or
        /// an exception yields an empty ConfigData, so callers always get an object.
        /// </summary>
        private static ConfigData DeserializeConfigData(object o)
        {
            try
            {
                lock (ms_ConfigProvider)
                {
                    var res = ms_ConfigProvider.GetConfigData(o);
                    if (res != null)
                        return res;
                }
            }
            catch (Exception ex)
            {
                Core.Logger.Log.Error(NSPQViewPreferences + ".DeserializeConfigData", ex.Message);
            }
            return new ConfigData();
        }

        /// <summary>
        /// Loads defaults only once: the first non-null data with sections fills the store, and
        /// later calls are logged and ignored while the store has any sections.
        /// </summary>
        public static void DefaultPreferencesSet(ConfigData data)
        {
            try
            {
                if (data == null)
                {
                    Core.Logger.Log.Warning(NSPQViewPreferences + ".DefaultPreferencesSet", "Invalid input object; call aborted");
                    return;
                }

                lock (m_Preferences_Default)
                {
                    if (m_Preferences_Default.Sections.Count == 0)
                    {
                        // UpdateConfig copies data into the existing static object instead of
                        // replacing it, because the object is also the lock that guards it.
                        m_Preferences_Default.UpdateConfig(data, true);
                        Core.Logger.Log.Debug(NSPQViewPreferences + ".DefaultPreferencesSet", "Default preferences loaded (" + m_Preferences_Default.Sections.Count + " sections) ");
                    }
                    else
                        Core.Logger.Log.Warning(NSPQViewPreferences + ".DefaultPreferencesSet", "Attempt to overwrite default settings; call aborted");
                }
            }
            catch (Exception ex)
            {
                Core.Logger.Log.Error(NSPQViewPreferences + ".DefaultPreferencesSet", ex.ToString());
            }
        }

        public static void DefaultPreferencesLoad(object data)
        {
            DefaultPreferencesSet(DeserializeConfigData(data));
        }

        /// <summary>
        /// Reports whether defaults have been loaded, meaning the store has at least one section.
        /// </summary>
        public static bool DefaultPreferencesStatus()
        {
            lock (m_Preferences_Default)
            {
                try
                {
                    return m_Preferences_Default.Sections.Count > 0;
                }
                catch
                {
                    return false;
                }
            }
        }

        /// <summary>
        /// Returns a clone so callers cannot change the shared defaults; null is returned only if
        /// cloning throws.
        /// </summary>
        public static ConfigData DefaultPreferencesGet()
        {
            lock (m_Preferences_Default)
            {
                try
                {
                    return (ConfigData)m_Preferences_Default.Clone();
                }
                catch
                {
                    return null;
                }
            }
        }

        /// <summary>
        /// Builds a system entry from a clone of the defaults, first calling
        /// RemoveInvalidPreferences on the overrides against that clone and then applying them, and
        /// replaces any earlier entry for the same system. If defaults are not loaded yet, the
        /// entry starts from an empty store.
        /// </summary>
        public static void SystemPreferencesSet(string system, ConfigData overrides)
        {
            try
            {
                if (overrides == null)
                {
                    Core.Logger.Log.Warning(NSPQViewPreferences + ".SystemPreferencesSet", "Invalid input object; call aborted");
                    return;
                }

                lock (m_Preferences_System)
                {
                    ConfigData merged = DefaultPreferencesGet();
                    overrides.RemoveInvalidPreferences(merged);
                    merged.UpdateConfig(overrides, true);
                    // Storing under the indexer overwrites an existing entry instead of throwing
                    // on a duplicate key.
                    m_Preferences_System[system] = merged;
                }
            }
            catch (Exception ex)
            {
                Core.Logger.Log.Error(NSPQViewPreferences + ".SystemPreferencesSet('" + system + "')", ex.ToString());
            }
        }

        public static void SystemPreferencesLoad(string system, object overrides)
        {
            SystemPreferencesSet(system, DeserializeConfigData(overrides));
        }

        /// <summary>
        /// True only when the system exists and its preferences have at least one section; a null
        /// system makes ContainsKey throw, which is swallowed and gives false.
        /// </summary>
        public static bool SystemPreferencesStatus(string system)
        {
            lock (m_Preferences_System)
            {
                try
                {
                    if (m_Preferences_System.ContainsKey(system))
                        return m_Preferences_System[system] != null && m_Preferences_System[system].Sections.Count > 0;
                }
                catch
                {
                }
                return false;
            }
        }

        /// <summary>
        /// An empty system name means the current SystemID; an unknown system, or an error, returns
        /// a clone of the defaults instead.
        /// </summary>
        public static ConfigData SystemPreferencesGet(string system)
        {
            try
            {
                lock (m_Preferences_System)
                {
                    // SystemID's getter locks m_Preferences_System too; Monitor locks are
                    // re-entrant, so taking it again on the same thread does not block.
                    if (system == "") system = SystemID;
                    if (m_Preferences_System.ContainsKey(system))
                        return (ConfigData)m_Preferences_System[system].Clone();
                }
            }
            catch (Exception ex)
            {
                Core.Logger.Log.Error(NSPQViewPreferences + ".SystemPreferencesGet('" + system + "')", ex.ToString());
                Core.Logger.Log.Warning(NSPQViewPreferences + ".SystemPreferencesGet('" + system + "')", "Returning default preferences object");
            }

            return DefaultPreferencesGet();
        }

        /// <summary>
        /// Current system ID held in PreferencesContext. When none is stored, it adopts the only
        /// registered system if exactly one exists, otherwise the default system ID; failing both
        /// it returns "".
        /// </summary>
        public static string SystemID
        {            
            get
            {
                try
                {
                    if (!PreferencesContext.IsObjectSet("PQViewPreferences_SiteID") || (string)Utils.FixNull(PreferencesContext.GetObject("PQViewPreferences_SiteID"),"") == "")
                        lock (m_Preferences_System)
                        {
                            // With a single registered system its key is chosen even when a
                            // default system ID is set.
                            if (m_Preferences_System.Count == 1)
                                PreferencesContext.SetObject("PQViewPreferences_SiteID", m_Preferences_System.Keys.First());
                            else if (m_DefaultSystemID != "")
                                PreferencesContext.SetObject("PQViewPreferences_SiteID", m_DefaultSystemID);
                        }
                }
                catch { }
                return (string)Utils.FixNull(PreferencesContext.GetObject("PQViewPreferences_SiteID"), "");
            }

            set
            {
                PreferencesContext.SetObject("PQViewPreferences_SiteID", value);
            }
        }


        /// <summary>
        /// Write-once: the setter takes effect only while the stored value is empty; the getter
        /// trims, though SystemID reads the untrimmed field.
        /// </summary>
        public static string DefaultSystemID
        {
            get
            {
                return m_DefaultSystemID.Trim();
            }

            set
            {
                if (m_DefaultSystemID == "")
                    m_DefaultSystemID = value;
            }
        }


        public static bool UseSessionPreferencesCache
        {
            get;
            set;
        }

        /// <summary>
        /// Maximum age in seconds of cached session preferences; write-once like DefaultSystemID.
        /// For example, an unset value reports 600 (ten minutes).
        /// </summary>
        public static double SessionPreferencesCacheMaxAge
        {
            get
            {
                return m_SessionPreferencesCacheMaxAge != 0 ? 
                    m_SessionPreferencesCacheMaxAge : 
                    600; //Default age is 10 mins
            }

            set
            {
                if(m_SessionPreferencesCacheMaxAge == 0)
                    m_SessionPreferencesCacheMaxAge = value;
            }
        }

        /// <summary>
        /// Drops cache entries whose Updated time is older than now minus the max age; Math.Abs
        /// makes a negative configured age act like its positive value.
        /// </summary>
        private static void ClearSessionCache()
        {
            lock (m_SessionCache)
            {
                var drop = DateTime.Now.AddSeconds(-Math.Abs(SessionPreferencesCacheMaxAge));
                // Iterating a snapshot of the keys lets entries be removed during the loop without
                // invalidating the enumerator.
                foreach (string k in m_SessionCache.Keys.ToArray())                
                    if (m_SessionCache.ContainsKey(k) && m_SessionCache[k] != null && 
                        m_SessionCache[k].Updated < drop)
                        m_SessionCache.Remove(k);                
            }
        }

        /// <summary>
        /// Runs the context hook for newly installed session preferences; errors from the hook are
        /// logged rather than passed to the caller.
        /// </summary>
        protected static void InitPreferencesContext(PQViewPreferences preferences)
        {
            try
            {
                if (PreferencesContext_Init == null)
                    PreferencesContext_Init = (p) =>
                    {
                        Thread.CurrentThread.CurrentUICulture = p.CultureInfo();
                    };
                PreferencesContext_Init(preferences);
            }
            catch (Exception ex)
            {
                Core.Logger.Log.Error(NSPQViewPreferences + ".InitPreferencesContext()", ex.ToString());
            }
        }

        /// <summary>
        /// Installs session preferences for a system and session. A cache hit (cache enabled,
        /// non-empty session) reuses the cached object and refreshes its timestamp. Otherwise a new
        /// two-layer chain is built: the system's preferences, then the overrides after
        /// RemoveInvalidPreferences is called on them against the system layer.
        /// </summary>
        public static void SessionPreferencesSet(string system, string session, ConfigData overrides)
        {
            try
            {
                PQViewPreferences srcprefs = null;

                if (UseSessionPreferencesCache && session != "")
                {
                    ClearSessionCache();
                    lock (m_SessionCache)
                    {
                        // Cache key joins both IDs. For example, system "plant1" and session "abc"
                        // give "plant1::abc".
                        var id = system + "::" + session;
                        if (m_SessionCache.ContainsKey(id) && m_SessionCache[id] != null)
                        {
                            srcprefs = m_SessionCache[id].Preferences;
                            m_SessionCache[id].Updated = DateTime.Now;
                        }
                    }
                }
                
                if (srcprefs == null)
                    lock (m_Preferences_System)
                    {
                        // An empty system resolves through SystemID, and an unknown one yields the
                        // defaults, so a source layer is always present.
                        ConfigData sysprefs = SystemPreferencesGet(system);

                        srcprefs = new PQViewPreferences(new PQViewConfigChain(sysprefs));
                        // Empty or null overrides leave a one-layer chain holding only the system
                        // preferences.
                        if (overrides != null && overrides.Sections.Count > 0)
                        {
                            overrides.RemoveInvalidPreferences(sysprefs);
                            srcprefs.m_Config.AddConfig(overrides);
                        }
                    }

                SessionPreferencesSet_Internal(system, session, srcprefs);
            }
            catch (Exception ex)
            {
                Core.Logger.Log.Error(NSPQViewPreferences + ".SystemPreferencesSet('" + system + "',[ConfigData])", ex.ToString());
            }
        }

        /// <summary>
        /// Makes the given object the session preferences for the current context, stored by
        /// reference and not copied. It then records both IDs, runs the context hook and sets the
        /// localization culture from it.
        /// </summary>
        public static void SessionPreferencesSet_Internal(string system, string session, PQViewPreferences sessionPrefs)
        {
            try
            {
                SystemID = system;
                SessionID = session;

                PreferencesContext.SetObject("PQViewPreferences_SessionPreferences", sessionPrefs);
                InitPreferencesContext(sessionPrefs);
                Core.Localization.Localize.SetCulture(sessionPrefs.CultureInfo());
            }
            catch (Exception ex)
            {
                Core.Logger.Log.Error(NSPQViewPreferences + ".SystemPreferencesSet('" + system + "',[PQViewPreferences])", ex.ToString());
            }
        }

        /// <summary>
        /// A preferences object with two or more layers is installed as is. One with exactly one
        /// layer has that layer treated as overrides and re-layered on the system preferences. A
        /// null or empty one installs the system preferences alone.
        /// </summary>
        public static void SessionPreferencesSet(string system, string session, PQViewPreferences preferences)
        {
            ConfigData overrides = null;

            if (preferences != null && preferences.m_Config != null &&
                preferences.m_Config.ConfigCount > 0)
            {
                if(preferences.m_Config.ConfigCount > 1)
                {//use multisource preferences directly
                    SessionPreferencesSet_Internal(system, session, preferences);
                    return;
                }
                else
                    overrides = preferences.m_Config.GetConfig(0);
            }

            SessionPreferencesSet(system, session, overrides);
        }

        public static void SessionPreferencesLoad(string system, string session, object data)
        {
            // Deserialization failures give an empty ConfigData, which installs the system
            // preferences without overrides.
            SessionPreferencesSet(system, session, DeserializeConfigData(data));
        }

        /// <summary>
        /// The overloads below reuse the system and session IDs already stored in the context.
        /// </summary>
        public static void SessionPreferencesSet(ConfigData overrides)
        {
            SessionPreferencesSet(SystemID, SessionID, overrides);
        }

        public static void SessionPreferencesSet(PQViewPreferences prefs)
        {
            SessionPreferencesSet(SystemID, SessionID, prefs);
        }

        public static void SessionPreferencesLoad(object overrides)
        {
            SessionPreferencesLoad(SystemID, SessionID, overrides);
        }

        /// <summary>
        /// Only checks that the context slot was set; the stored value may still be null.
        /// </summary>
        public static bool SessionPreferencesStatus()
        {
            return PreferencesContext.IsObjectSet("PQViewPreferences_SessionPreferences");
        }

        /// <summary>
        /// Creates session preferences on first use from the current system with no overrides, and
        /// returns the stored object itself, so changes to it affect later lookups.
        /// </summary>
        protected static PQViewPreferences SessionPreferencesGet_Internal()
        {
            if (!SessionPreferencesStatus())
                SessionPreferencesSet(SystemID, SessionID, new ConfigData());
            return PreferencesContext.GetObject("PQViewPreferences_SessionPreferences") as PQViewPreferences;
        }

        /// <summary>
        /// Builds a separate object whose chain is rebuilt from Clone() of each stored layer, so
        /// edits to the returned chain leave the stored session chain unchanged. Its derived values
        /// start null and are rebuilt on first access. With no usable session preferences it
        /// returns a new object whose chain is null.
        /// </summary>
        public static PQViewPreferences SessionPreferencesGet()
        {
            try
            {
                var res = SessionPreferencesGet_Internal();
                if (res != null)
                {
                    if (res.m_Config != null && res.m_Config.ConfigCount > 0)
                    {
                        PQViewPreferences retprefs = new PQViewPreferences();
                        retprefs.m_Config = new PQViewConfigChain((ConfigData)res.m_Config.GetConfig(0).Clone());
                        for (int i = 1; i < res.m_Config.ConfigCount; i++)
                            retprefs.m_Config.AddConfig((ConfigData)res.m_Config.GetConfig(i).Clone());

                        return retprefs;
                    }
                }                    
            }
            catch { }

            return new PQViewPreferences();
        }

        public static PQViewConfigChain SessionPreferencesConfigGet()
        {
            try
            {
                // When session preferences fall back to the empty object, its null chain is
                // returned as is; the empty chain below is reached only if an exception is thrown.
                return SessionPreferencesGet().m_Config;
            }
            catch { }
            return new PQViewConfigChain(null);
        }

        /// <summary>
        /// Session ID held in PreferencesContext; a missing value reads as "".
        /// </summary>
        public static string SessionID
        {
            get { return (string)Utils.FixNull(PreferencesContext.GetObject("PQViewPreferences_SessionID"),""); }
            set { PreferencesContext.SetObject("PQViewPreferences_SessionID", value); }
        }

        
        #endregion

        #region Convenient local preferences access methods
        //Convenient methods to use with local based localization: 
        //session preferences are checked at every call, but nothing worse happends

        public static string GetPreference(string section, string key, string def = "")
        {
            try
            {
                // Each static getter below reads through the session preferences, creating them on
                // demand, and returns a fixed fallback if anything throws.
                return SessionPreferencesGet_Internal().m_Config.GetValue(section, key, def);
            }
            catch (Exception ex)
            {
                Core.Logger.Log.Debug(NSPQViewPreferences + ".GetPreference - ERROR", ex.ToString());
            }
            return def;
        }

        public static Type GetPreferenceType(string section, string key)
        {
            try
            {
                // Falls back to string when the key's type cannot be resolved.
                return SessionPreferencesGet_Internal().m_Config.GetKeyType(section, key);
            }
            catch (Exception ex)
            {
                Core.Logger.Log.Debug(NSPQViewPreferences + ".GetPreferenceType - ERROR", ex.ToString());
            }
            return typeof(string);
        }


        public static PQViewUnits GetUnits()
        {
            try
            {
                return SessionPreferencesGet_Internal().PQViewUnits();
            }
            catch (Exception ex)
            {
                Core.Logger.Log.Debug(NSPQViewPreferences + ".GetUnits - ERROR", ex.ToString());
            }

            return new PQViewUnits();
        }

        public static System.Globalization.CultureInfo GetCultureInfo()
        {
            try
            {
                return SessionPreferencesGet_Internal().CultureInfo();
            }
            catch (Exception ex)
            {
                Core.Logger.Log.Debug(NSPQViewPreferences + ".GetUnits - ERROR", ex.ToString());
            }

            // Falls back to the thread's current UI culture rather than a fixed culture.
            return System.Threading.Thread.CurrentThread.CurrentUICulture;
        }

        public static MeasurementTimeZone GetLocalTimeRule()
        {
            try
            {
                return SessionPreferencesGet_Internal().LocalTimeRule();
            }
            catch (Exception ex)
            {
                Core.Logger.Log.Debug(NSPQViewPreferences + ".GetLocalTimeRule - ERROR", ex.ToString());
            }

            // Unlike an initialised instance, whose rule defaults to UserTimeZone, this error
            // fallback is SiteTimeZone.
            return MeasurementTimeZone.SiteTimeZone;
        }

        public static bool LocalTimeZoneIsUser()
        {
            return GetLocalTimeRule() == MeasurementTimeZone.UserTimeZone;
        }

        public static TimeZoneInfo GetTimeZone()
        {
            try
            {
                return SessionPreferencesGet_Internal().TimeZone();
            }
            catch(Exception ex)
            {
                Core.Logger.Log.Debug(NSPQViewPreferences + ".GetTimeZone - ERROR", ex.ToString());
            }

            return TimeZoneInfo.Local;
        }



        public static PQViewCultureInfo GetPQViewCultureInfo()
        {
            try
            {
                return SessionPreferencesGet_Internal().PQViewCultureInfo();
            }
            catch (Exception ex)
            {
                Core.Logger.Log.Debug(NSPQViewPreferences + ".GetUnits - ERROR", ex.ToString());
            }

            return new PQViewCultureInfo();
        }

        #endregion

        #region Object names

        /// <summary>
        /// Prefix for the source names passed to the logger.
        /// </summary>
        public const string NSPQViewPreferences = "PQViewPreferences";

        #endregion
    }


    #region classes
    /// <summary>
    /// Session cache entry: the cached preferences and the time they were last used, which
    /// ClearSessionCache compares against the max age.
    /// </summary>
    public class PQViewPreferencesSession
    {
        public PQViewPreferences Preferences;
        public DateTime Updated;
    }

    //Units preferences

    [Serializable]
    [System.Runtime.Serialization.DataContractAttribute]
    public class PQViewUnits
    {
        [System.Runtime.Serialization.DataMemberAttribute]
        public UnitsAngle UnitAngle;

        [System.Runtime.Serialization.DataMemberAttribute]
        public UnitsDate UnitDate;

        [System.Runtime.Serialization.DataMemberAttribute]
        public UnitsTime UnitTime;

        [System.Runtime.Serialization.DataMemberAttribute]
        public UnitsVoltage UnitVoltage;

        [System.Runtime.Serialization.DataMemberAttribute]
        public UnitsCurrent UnitCurrent;

        [System.Runtime.Serialization.DataMemberAttribute]
        public UnitsPower UnitPower;

        [System.Runtime.Serialization.DataMemberAttribute]
        public UnitsTemperature UnitTemperature;

        [System.Runtime.Serialization.DataMemberAttribute]
        public UnitsImpedance UnitImpedance;

        /// <summary>
        /// Frequency defaults to Hz; the other units default to their enum's zero value.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute]
        public UnitsFrequency UnitFrequency = UnitsFrequency.Hz;

        public PQViewUnits()
        {
        }

        /// <summary>
        /// The angle unit is not a parameter, so UnitAngle keeps its enum's zero value.
        /// </summary>
        public PQViewUnits(
            UnitsDate _UnitDate,
            UnitsTime _UnitTime,
            UnitsVoltage _UnitVoltage,
            UnitsCurrent _UnitCurrent,
            UnitsPower _UnitPower,
            UnitsFrequency _UnitFrequency,
            UnitsTemperature _UnitTemperature,
            UnitsImpedance _UnitImpedance)
        {
            this.UnitDate = _UnitDate;
            this.UnitTime = _UnitTime;
            this.UnitVoltage = _UnitVoltage;
            this.UnitCurrent = _UnitCurrent;
            this.UnitPower = _UnitPower;
            this.UnitFrequency = _UnitFrequency;
            this.UnitTemperature = _UnitTemperature;
            this.UnitImpedance = _UnitImpedance;
        }
    }
    #endregion

}
