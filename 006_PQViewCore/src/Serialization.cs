using System;
using System.Data;
using System.Collections.Concurrent;
using System.Linq;
using System.Text;
using System.Xml.Serialization;
using System.IO;

namespace PQView.Core
{
    /// <summary>
    /// XML helpers that swallow every exception and return an empty string, false or null, so
    /// callers cannot tell the cause of a failure.
    /// </summary>
    public class Serialization
    {
        private const string UTF16 = "utf-16";

        private static readonly ConcurrentDictionary<Type, XmlSerializer> serializers = new ConcurrentDictionary<Type, XmlSerializer>();

        private static XmlSerializer GetSerializer(Type t)
        {
            return serializers.GetOrAdd(t, k => XmlSerializer.FromTypes(new Type[] { k })[0]);
        }

        /// <summary>
        /// Serialize to string slightly differently if we want to use UTF16. We need this for DB connection strings that use
        /// unicode, e.g. "Store Data\Projects\99f76adc-a79b-4d51-95de-31eea29153ed\events.pqdx".
        /// </summary>
        /// <param name="ol">Object to serialize</param>
        /// <param name="utf16encode">True to force UTF16 encoding, False to force UTF8 encoding.</param>
        /// <returns>Serialized string with XML declaration set to UTF16 (or UTF8, either way).</returns>
        public static string Serialize(object ol, bool utf16encode = false)
        {
            try
            {
                // An empty prefix mapped to an empty namespace stops the xsi and xsd declarations
                // from being written.
                XmlSerializerNamespaces ns = new XmlSerializerNamespaces();
                ns.Add(string.Empty, string.Empty);

                using (MemoryStream str = new MemoryStream())
                {
                    // UTF8 without a BOM, so the returned string does not start with a stray
                    // byte-order character.
                    Encoding ue = (utf16encode ? (Encoding)new UnicodeEncoding() : (Encoding)new UTF8Encoding(false));
                    using (StreamWriter sw = new StreamWriter(str, ue))
                    {
                        // FromTypes is used instead of new XmlSerializer; it takes the runtime
                        // type, so derived objects serialize with their own fields.
                        GetSerializer(ol.GetType()).Serialize(sw, ol, ns);
                        // Decodes the buffer with the same encoding, so the declaration names that
                        // encoding; Deserialize reads it back from there.
                        return ue.GetString(str.ToArray(), 0, (int)str.Length);
                    }
                }
            }
            catch { }
            return "";
        }

        /// <summary>
        /// Serialize Class to a XML file using UTF8 encoding with XML Declaration
        /// </summary>
        /// <param name="ol">Object to serialize</param>
        /// <param name="filename">the Filename to serialize to. This can be a fully qualifed or a relative path</param>
        /// <returns>True when the file was written</returns>
        public static bool Serialize(object ol, string filename) {
            // Writes with the default StreamWriter encoding while the declaration says utf-8.
            try {
                string s = Serialize(ol, false);
                if (s.Length == 0)
                    return false;
                using (StreamWriter sw = new StreamWriter(filename)) {
                    sw.Write(s);
                    sw.Flush();
                    sw.Close();
                }
                return true;
            }
            catch { }
            return false;
        }

        /// <summary>
        /// Deserializes a BinaryStream into an object of the type specified in objType
        /// </summary>
        /// <param name="str">Incoming BinaryStream</param>
        /// <param name="objType">Type of object to return</param>
        /// <returns>null if unsuccessful otherwise object with the type of objType</returns>
        public static object DeserializeStream(Stream str, Type objType) {
            object obj = null;
            try {
                // This namespace setup has no effect on deserialization.
                XmlSerializerNamespaces ns = new XmlSerializerNamespaces();
                ns.Add(string.Empty, string.Empty);

                // A null type falls through and returns null.
                if (objType != null) {
                    obj = GetSerializer(objType).Deserialize(str);
                    return obj;
                }
            } catch (Exception ) { }
            return null;
        }

        /// <summary>
        /// Deserializes an XML string into an object of the type specified in objType
        /// </summary>
        /// <param name="str"></param>
        /// <param name="objType"></param>
        /// <param name="utf16encoding">Null causes this function to determine the encoding by inspecting the string.</param>
        /// <returns></returns>
        public static object Deserialize(string str, Type objType, bool? utf16encoding = null)
        {
            object obj = null;
            // Only text before the first '>' is inspected, which is the XML declaration when one
            // is present.
            if (!utf16encoding.HasValue)
            {
                // Inspect the XML declaration to determine the encoding
                int x = str.IndexOf(">");
                // The '>' must come after at least six characters; shorter prefixes, or none found
                // (-1), default to UTF8.
                if (x > UTF16.Length)
                    utf16encoding = (str.Substring(0, x).ToLower().Contains(UTF16));
                else
                    utf16encoding = (false);
            }
            
            if (utf16encoding.Value)
            {
                // Encoding.Unicode is little-endian UTF16, matching UnicodeEncoding in Serialize.
                using (MemoryStream str2 = new MemoryStream(Encoding.Unicode.GetBytes(str)))
                    obj = DeserializeStream(str2, objType);
            }
            else
            {
                using (MemoryStream str2 = new MemoryStream(Encoding.UTF8.GetBytes(str)))
                    obj = DeserializeStream(str2, objType);
            }
            return obj;
        }

        /// <summary>
        /// Encodes a string into hex-encoded format, line by line
        /// </summary>
        /// <param name="Str">String to encode</param>
        /// <returns>The hex-encoded string</returns>
        public static string HexEncode(String Str)
        {
            String Line = null;
            StringBuilder Data = new StringBuilder();

            using (StringReader Reader = new StringReader(Str))
            {
                // ReadLine drops the line ends, and each line gets CRLF, so a lone LF becomes CRLF
                // and a final line ending is not preserved.
                while ((Line = Reader.ReadLine()) != null)
                {
                    // Each character gives two UTF16 little-endian bytes, for example "A" becomes
                    // "4100".
                    byte[] byteArray = UnicodeEncoding.Unicode.GetBytes(Line);
                    foreach (byte data in byteArray)
                        Data.Append(data.ToString("X2"));

                    Data.Append("\r\n");
                }
            }
            return Data.ToString();
        }

        public static string SerializeToHexString(object o)
        {
            return HexEncode(Serialize(o));
        }
    }
}
