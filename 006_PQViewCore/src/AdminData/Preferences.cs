/*
 * Collects Preference pairs and joins them into query-string text in three ways: URL-encoded,
 * URL-decoded or raw. Each method walks the list in order and puts & between entries.
 */
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Runtime.Serialization;
using System.Text;

namespace PQView.Core.AdminData
{
    [CollectionDataContract(Name="preferences")]
    public class Preferences : List<Preference>
    {
        public Preferences()
        {}

        /// <summary>
        /// WebUtility.UrlEncode turns a space into + and &amp; into %26, so ("a b", "1&amp;2")
        /// becomes a+b=1%262.
        /// </summary>
        public string ToUrlString()
        {
            StringBuilder str = new StringBuilder();
            foreach(Preference pref in this)
            {
                str.Append(WebUtility.UrlEncode(pref.Name) + "=" + WebUtility.UrlEncode(pref.Value));
                // The separator is skipped when the current entry is the same object as the last
                // one. An empty list never reaches Last() and returns an empty string.
                if (pref != this.Last())
                {
                    str.Append("&");
                }
            }

            return str.ToString();
        }

        public string ToUrlDecodedQueryString()
        {
            StringBuilder str = new StringBuilder();
            foreach(Preference pref in this)
            {
                str.Append(WebUtility.UrlDecode(pref.Name) + "=" + WebUtility.UrlDecode(pref.Value));
                if (pref != this.Last())
                {
                    str.Append("&");
                }
            }

            return str.ToString();
        }

        public override string ToString()
        {
            StringBuilder str = new StringBuilder();
            foreach(Preference pref in this)
            {
                str.Append(pref.Name + "=" + pref.Value);
                if (pref != this.Last())
                {
                    str.Append("&");
                }
            }

            return str.ToString();
        }
    }
}
