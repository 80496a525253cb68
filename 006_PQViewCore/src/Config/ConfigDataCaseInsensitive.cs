/*
 * Builds configuration data whose section lookups ignore case, by wrapping a new or copied section
 * collection with an ordinal case-insensitive comparer.
 */
using System;
using System.CodeDom;


namespace PQView.Core.Config
{
    public class ConfigDataCaseInsensitive : ConfigData
    {
        public ConfigDataCaseInsensitive() : base(new SectionDataCollection(StringComparer.OrdinalIgnoreCase))
        {
        }

        public ConfigDataCaseInsensitive(SectionDataCollection sdc) : base(new SectionDataCollection(sdc, StringComparer.OrdinalIgnoreCase))
        {
        }

        /// <summary>
        /// Copies the sections of an existing ConfigData into a case-insensitive collection through
        /// the two-argument SectionDataCollection constructor.
        /// </summary>
        public ConfigDataCaseInsensitive(ConfigData ori) : this(new SectionDataCollection(ori.Sections, StringComparer.OrdinalIgnoreCase))
        {
        }
    }
}
