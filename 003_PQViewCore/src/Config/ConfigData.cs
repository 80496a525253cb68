using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace PQView.Core.Config
{
    /// <summary>
    /// The keys of one section, in the order they were added; names compare with the section's
    /// comparer.
    /// </summary>
    public class KeyDataCollection : IEnumerable<KeyData>
    {
        private readonly List<KeyData> m_keys = new List<KeyData>();
        private readonly IEqualityComparer<string> m_comparer;

        internal KeyDataCollection(IEqualityComparer<string> comparer)
        {
            m_comparer = comparer;
        }

        internal int Count
        {
            get { return m_keys.Count; }
        }

        internal KeyData GetKeyData(string keyName)
        {
            return m_keys.FirstOrDefault(k => m_comparer.Equals(k.KeyName, keyName));
        }

        /// <summary>
        /// Adds the key, or replaces the one with the same name.
        /// </summary>
        internal void SetKeyData(KeyData key)
        {
            int i = m_keys.FindIndex(k => m_comparer.Equals(k.KeyName, key.KeyName));
            if (i >= 0)
                m_keys[i] = key;
            else
                m_keys.Add(key);
        }

        internal bool RemoveKey(string keyName)
        {
            return m_keys.RemoveAll(k => m_comparer.Equals(k.KeyName, keyName)) > 0;
        }

        public IEnumerator<KeyData> GetEnumerator()
        {
            return m_keys.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

    public class SectionData
    {
        internal SectionData(string sectionName, IEqualityComparer<string> comparer)
        {
            SectionName = sectionName;
            Keys = new KeyDataCollection(comparer);
        }

        public string SectionName { get; private set; }

        public KeyDataCollection Keys { get; private set; }
    }

    /// <summary>
    /// The sections of a ConfigData; section and key names compare with the given comparer.
    /// </summary>
    public class SectionDataCollection : IEnumerable<SectionData>
    {
        private readonly List<SectionData> m_sections = new List<SectionData>();
        internal readonly IEqualityComparer<string> m_comparer;

        internal SectionDataCollection() : this(StringComparer.Ordinal)
        {
        }

        public SectionDataCollection(IEqualityComparer<string> comparer)
        {
            m_comparer = comparer;
        }

        /// <summary>
        /// A deep copy of ori under another comparer.
        /// </summary>
        public SectionDataCollection(SectionDataCollection ori, IEqualityComparer<string> comparer) : this(comparer)
        {
            foreach (SectionData section in ori)
                foreach (KeyData key in section.Keys)
                    GetOrAddSection(section.SectionName).Keys.SetKeyData((KeyData)key.Clone());
        }

        public int Count
        {
            get { return m_sections.Count; }
        }

        internal SectionData GetSectionData(string sectionName)
        {
            return m_sections.FirstOrDefault(s => m_comparer.Equals(s.SectionName, sectionName));
        }

        internal SectionData GetOrAddSection(string sectionName)
        {
            SectionData section = GetSectionData(sectionName);
            if (section == null)
            {
                section = new SectionData(sectionName, m_comparer);
                m_sections.Add(section);
            }
            return section;
        }

        internal void RemoveSection(string sectionName)
        {
            m_sections.RemoveAll(s => m_comparer.Equals(s.SectionName, sectionName));
        }

        public IEnumerator<SectionData> GetEnumerator()
        {
            return m_sections.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

    /// <summary>
    /// A set of preferences: sections of keys (KeyData), as read from an INI text.
    /// </summary>
    public class ConfigData : ICloneable
    {
        public ConfigData() : this(new SectionDataCollection())
        {
        }

        public ConfigData(SectionDataCollection sections)
        {
            Sections = sections;
        }

        public SectionDataCollection Sections { get; private set; }

        public object Clone()
        {
            return new ConfigData(new SectionDataCollection(Sections, Sections.m_comparer));
        }

        /// <summary>
        /// Merges source into this set: keys that exist here take source's value; keys and
        /// sections that don't are added when addMissing is set.
        /// </summary>
        public void UpdateConfig(ConfigData source, bool addMissing)
        {
            foreach (SectionData section in source.Sections)
            {
                SectionData target = addMissing ? Sections.GetOrAddSection(section.SectionName) : Sections.GetSectionData(section.SectionName);
                if (target == null)
                    continue;
                foreach (KeyData key in section.Keys)
                {
                    KeyData existing = target.Keys.GetKeyData(key.KeyName);
                    if (existing != null)
                        existing.Value = key.Value;
                    else if (addMissing)
                        target.Keys.SetKeyData((KeyData)key.Clone());
                }
            }
        }

        /// <summary>
        /// Drops every key (and then every empty section) that reference does not define.
        /// </summary>
        public void RemoveInvalidPreferences(ConfigData reference)
        {
            foreach (SectionData section in Sections.ToList())
            {
                SectionData known = reference.Sections.GetSectionData(section.SectionName);
                foreach (KeyData key in section.Keys.ToList())
                    if (known == null || known.Keys.GetKeyData(key.KeyName) == null)
                        section.Keys.RemoveKey(key.KeyName);
                if (section.Keys.Count == 0)
                    Sections.RemoveSection(section.SectionName);
            }
        }

        /// <summary>
        /// Sets each key's translated display name from its display name (or key name).
        /// </summary>
        public void Localize(Func<string, string> translate)
        {
            foreach (SectionData section in Sections)
                foreach (KeyData key in section.Keys)
                    key._keyDisplayNameTranslated = translate(string.IsNullOrEmpty(key._keyDisplayName) ? key._keyName : key._keyDisplayName);
        }
    }

    /// <summary>
    /// Layers of preferences, each later layer overriding the ones before it.
    /// </summary>
    public class PQViewConfigChain
    {
        internal readonly List<ConfigData> m_iniData = new List<ConfigData>();

        /// <summary>
        /// A chain over one layer; a null layer gives an empty chain.
        /// </summary>
        public PQViewConfigChain(ConfigData data)
        {
            if (data != null)
                m_iniData.Add(data);
        }

        public int ConfigCount
        {
            get { return m_iniData.Count; }
        }

        public void AddConfig(ConfigData data)
        {
            m_iniData.Add(data);
        }

        public ConfigData GetConfig(int index)
        {
            return m_iniData[index];
        }

        private KeyData FindKey(string section, string key)
        {
            for (int i = m_iniData.Count - 1; i >= 0; i--)
            {
                SectionData s = m_iniData[i].Sections.GetSectionData(section);
                KeyData k = s == null ? null : s.Keys.GetKeyData(key);
                if (k != null)
                    return k;
            }
            return null;
        }

        /// <summary>
        /// The value from the last layer that holds the key, else def.
        /// </summary>
        public string GetValue(string section, string key, string def)
        {
            KeyData k = FindKey(section, key);
            return k == null ? def : k.Value;
        }

        /// <summary>
        /// The declared type of the key in the last layer that declares one, else string.
        /// </summary>
        public Type GetKeyType(string section, string key)
        {
            for (int i = m_iniData.Count - 1; i >= 0; i--)
            {
                SectionData s = m_iniData[i].Sections.GetSectionData(section);
                KeyData k = s == null ? null : s.Keys.GetKeyData(key);
                if (k != null && k.KeyType != null)
                    return k.KeyType;
            }
            return typeof(string);
        }
    }

    /// <summary>
    /// Turns a serialized form of preferences into ConfigData.
    /// </summary>
    public interface IPQViewConfigProvider
    {
        ConfigData GetConfigData(object data);
    }

    /// <summary>
    /// Preferences that arrive as a URL-encoded INI text; null gives an empty set.
    /// </summary>
    public class PQViewConfigProviderURLString : IPQViewConfigProvider
    {
        public ConfigData GetConfigData(object data)
        {
            if (data == null)
                return new ConfigData();
            return new Ini.IniDataParser().Parse(Uri.UnescapeDataString(data.ToString().Replace('+', ' ')));
        }
    }

    /// <summary>
    /// Objects of the current thread's request (site, session, preferences, culture).
    /// </summary>
    public static class PreferencesContext
    {
        [ThreadStatic]
        private static Dictionary<string, object> s_objects;

        private static Dictionary<string, object> Objects
        {
            get { return s_objects ?? (s_objects = new Dictionary<string, object>()); }
        }

        public static bool IsObjectSet(string key)
        {
            return Objects.ContainsKey(key);
        }

        public static object GetObject(string key)
        {
            object value;
            return Objects.TryGetValue(key, out value) ? value : null;
        }

        public static void SetObject(string key, object value)
        {
            Objects[key] = value;
        }
    }

    /// <summary>
    /// Texts of the data manager shown to the user.
    /// </summary>
    public class Translation
    {
        public static string PQDMTranslateText(string text)
        {
            return Localization.Localize.TranslateText(text);
        }
    }
}

namespace PQView.Core.Config.Ini
{
    /// <summary>
    /// Reads INI text: [section] headers, key=value lines, and ; or # comment lines. Keys before
    /// the first header go to the section named "".
    /// </summary>
    public class IniDataParser
    {
        public ConfigData Parse(string text)
        {
            ConfigData data = new ConfigData();
            SectionData section = null;
            foreach (string raw in text.Split(new[] { "\r\n", "\n", "\r" }, StringSplitOptions.None))
            {
                string line = raw.Trim();
                if (line.Length == 0 || line.StartsWith(";") || line.StartsWith("#"))
                    continue;
                if (line.StartsWith("[") && line.EndsWith("]"))
                {
                    section = data.Sections.GetOrAddSection(line.Substring(1, line.Length - 2).Trim());
                    continue;
                }
                int eq = line.IndexOf('=');
                if (eq <= 0)
                    continue;
                if (section == null)
                    section = data.Sections.GetOrAddSection("");
                section.Keys.SetKeyData(new KeyData(line.Substring(0, eq).Trim()) { Value = line.Substring(eq + 1).Trim() });
            }
            return data;
        }
    }
}
