using System.Collections.Generic;
using System.Globalization;

namespace PQView.Core.Localization
{
    /// <summary>
    /// Where Localize gets its translations (CSV files by default).
    /// </summary>
    public interface ILocalizationSource
    {
        void SetParameters(string parameters);

        List<string> AvailableCultures();

        /// <summary>
        /// Adds the module's translations for the culture to results, creating it when null.
        /// </summary>
        bool LoadTranslatedStrings(string module, CultureInfo culture, ref Dictionary<string, string> results, object caller = null);

        bool ImportTranslations(string module, string culture, IDictionary<string, string> translations, bool overwrite);
    }
}
