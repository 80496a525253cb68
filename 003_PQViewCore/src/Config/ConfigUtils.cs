/*
 * Builds lists of display/data pairs for option pickers, from either an enum type or two parallel
 * arrays. Both methods pick a label, optionally translate it through Localize, wrap it in the
 * prefix and suffix, and pair it with the value converted by KeyData.OptionToString. Both return
 * null rather than an empty list for unusable input, and skip any entry that throws.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using PQView.Core.Localization;

namespace PQView.Core.Config
{
    public class ConfigUtils
    {
        public static List<DisplayDataPair> EnumToList(Type t, string prefix = "", string append = "", bool translateText = false, bool translateKey = false)
        {
            List<DisplayDataPair> pairs = null;
            string display;
            if (t != null && t.IsEnum)
            {
                pairs = new List<DisplayDataPair>();
                Array all = Enum.GetValues(t);
                foreach (var item in all)
                {
                    try
                    {
                        // A Description attribute on the enum member, when present, supplies the
                        // label instead of the member name.
                        DescriptionAttribute[] attributes = (DescriptionAttribute[])t.GetField(item.ToString()).GetCustomAttributes(typeof(DescriptionAttribute), false);
                        if (attributes != null && attributes.Length > 0)
                        {
                            display = attributes[0].Description;
                        }
                        else
                        {
                            display = Enum.GetName(t, item);
                        }
                        // When both flags are set, translateKey wins, so translateText applies
                        // only when translateKey is false.
                        if (translateKey)
                            display = Localize.Translate(display);
                        else if (translateText)
                            display = Localize.TranslateText(display);

                        // For example, prefix "- " with an empty append turns "Red" into "- Red".
                        display = $"{prefix}{display}{append}";

                        pairs.Add(new DisplayDataPair(display, KeyData.OptionToString(item)));
                    }
                    catch
                    {                        
                    }
                }
            }
            return pairs;
        }

        public static List<DisplayDataPair> ArraysToList(string[] display, object[] data, string prefix = "", string append = "", bool translateText = false, bool translateKey = false)
        {
            List<DisplayDataPair> pairs = null;
            // Mismatched lengths give null rather than a partial list, because each label must
            // pair with the value at the same index.
            if (display != null && data != null && display.Length == data.Length)
            {
                pairs = new List<DisplayDataPair>();
                string d;
                for (int i = 0; i < display.Length; i++)
                {
                    try
                    {
                        d = display[i];
                        if (translateKey)
                            d = Localize.Translate(d);
                        else if (translateText)
                            d = Localize.TranslateText(d);

                        d = $"{prefix}{d}{append}";

                        // If translation or conversion throws, this entry is dropped and the loop
                        // moves on to the next index.
                        pairs.Add(new DisplayDataPair(d, KeyData.OptionToString(data[i])));
                    }
                    catch
                    {                        
                    }
                }
            }
            return pairs;
        }
    }
}
