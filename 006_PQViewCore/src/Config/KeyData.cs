/*
 * Holds one configuration setting as a stored string, along with a key name, display names, a CLR
 * type and an optional list of display/value choices. ParseOption and OptionToString convert
 * between the stored string and typed objects. They use the invariant culture for numbers, hex
 * text for colors and the Serialization helper for other types. Type2ElemetType picks the editor
 * kind, looking first at the choice list and then at the CLR type, and TypeName exposes that
 * result for serialization. A multi-selection lives inside the single value string as a list that
 * starts with ';', which SelectedValues splits and joins.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace PQView.Core.Config
{
    /// <summary>
    /// These are the kinds of editor a key can map to. Members after TEXT_EDIT_STR take consecutive
    /// numbers, so reordering them changes their numeric values.
    /// </summary>
    public enum ElementType {TEXT_EDIT_STR = 0, SELECT_SGL, SELECT_MULTI,
        COLOR, CMD, BOOL, INT, DOUBLE, FILENAME, DIRECTORY_NAME, DICT, DATE_EDIT_STR }

    [Serializable]
    [DataContract(Name = "Property")]
    [XmlRoot("Property")]
    public class KeyData : ICloneable
    {
        /// <summary>
        /// The backing fields are internal and are left out of [Serializable] serialization, so
        /// stored data passes through the annotated properties below instead.
        /// </summary>
        [NonSerialized]
        internal string _value;
        [NonSerialized]
        internal string _keyName;
        [NonSerialized]
        internal string _keyDisplayName = null;
        [NonSerialized]
        internal string _keyDisplayNameTranslated = null;
        [NonSerialized]
        internal Type _keyType = null;
        [NonSerialized]
        internal List<DisplayDataPair> _values;

        #region Constructors
        /// <summary>
        /// Starts with an empty value and name and no choice list; unlike the named constructor, it
        /// accepts an empty name.
        /// </summary>
        public KeyData()
        {
            _value = "";
            _keyName = "";
            _values = null;
        }

        /// <summary>
        /// Throws for a null or empty name, so a key built this way always has a name.
        /// </summary>
        public KeyData(string keyName)
        {
            if (string.IsNullOrEmpty(keyName))
            {
                throw new ArgumentException("key name can not be empty");
            }
            _value = string.Empty;
            _keyName = keyName;
            _values = null;
        }
    

        /// <summary>
        /// Copies every field, but the choice list is the same List instance, so the original and
        /// the copy share one list and see each other's changes.
        /// </summary>
        public KeyData(KeyData ori)
        {
            _value = ori._value;
            _keyName = ori._keyName;
            _values = ori._values;
            _keyType = ori._keyType;
            _keyDisplayName = ori._keyDisplayName;
            _keyDisplayNameTranslated = ori._keyDisplayNameTranslated;
        }

        #endregion

        #region Members
        [DataMember(Name = "Value")]
        [XmlElement("Value")]
        public string Value { get { return _value; } set { _value = value; } }


        /// <summary>
        /// Example: the value ";a;;b" reads back as ["a","b"] because empty pieces are dropped, and
        /// setting ["a","b"] writes ";a;b". A value without a leading ';' reads as null, and
        /// setting a null or empty list leaves the value untouched.
        /// </summary>
        [DataMember(Name = "Values")]
        [XmlElement("Values")]
        public List<string> SelectedValues
        {
            //Intercepts serialization and divides the value into list the user provided to array here
            //Depends on the first character being ';' as flag
            get 
            {
                if (Value.StartsWith(";"))
                {
                    return _value.Split(';').Where(x => x != "").ToList();
                }
                return null;
            }
            set 
            {
                if (value != null && value.Count > 0)
                {
                    _value = ";" + String.Join(";", value.ToArray());
                }
            }
        }


        /// <summary>
        /// Assigning an empty string is ignored, so an empty incoming name cannot clear an existing
        /// one.
        /// </summary>
        [DataMember(Name = "Name")]
        [XmlElement("Name")]
        public string KeyName
        {
            get { return _keyName; }
            set
            {
                if (value != string.Empty)
                {
                    _keyName = value;
                }
            }
        }

        /// <summary>
        /// Reading returns the translated name first, then the plain display name, then the key
        /// name, skipping any that are null or empty; writing sets only the translated name.
        /// </summary>
        [DataMember(Name="DisplayName")]
        [XmlElement("DisplayName")]
        public string DiplayKeyName
        {
            get
            {
                if(_keyDisplayNameTranslated!=null && _keyDisplayNameTranslated!="")
                {
                    return (_keyDisplayNameTranslated);
                }

                if (_keyDisplayName!=null && _keyDisplayName!="")
                {
                    return (_keyDisplayName);
                }

                return (_keyName);
            }
            set
            {
                _keyDisplayNameTranslated = value;           
            }

        }

        /// <summary>
        /// The CLR type is excluded from XML and decides the editor kind that Type2ElemetType
        /// computes.
        /// </summary>
        [XmlIgnore]
        public Type KeyType
        {
            get { return _keyType; }
            set { _keyType = value; }
        }


        /// <summary>
        /// The value is always recomputed from the key, and the empty setter lets serializers
        /// assign this member while the incoming value is discarded.
        /// </summary>
        [DataMember(Name = "Type")]
        [XmlElement("Type")]
        public ElementType TypeName
        {
            get { return Type2ElemetType(this); }
            set { }

        }

        /// <summary>
        /// When this choice list is non-empty, the key becomes a single or multi select whatever
        /// its KeyType is.
        /// </summary>
        [DataMember(Name = "DisplayValues")]
        [XmlArray("DisplayValues")]
        public List<DisplayDataPair> Values {get { return _values; } set { _values = value; } }

       

        #endregion

        #region Methods

        /// <summary>
        /// Builds the copy through the copy constructor, so the clone shares its choice list with
        /// this key.
        /// </summary>
        public object Clone()
        {
            return new KeyData(this);
        }

        /// <summary>
        /// Converts a string to an output of the provided type
        /// </summary>
        /// <param name="s">Input string</param>
        /// <param name="t">Type to convert string to</param>
        /// <returns>Input string converted to output value, otherwise an empty string or the input string</returns>
        public static object ParseOption(string s, Type t)
        {
            //Returns object converted from string to of provided type

            if (s != null && t != null)
            {
                // A null string or null type skips every branch and returns an empty string. A
                // number that fails to parse also ends there, because its branch falls through to
                // the end.
                if (t.Equals(typeof(string)))
                {

                    return s;
                }

                if (t.Equals(typeof(bool)))
                {
                    // Only "true" in any letter case gives true; any other text, including "1",
                    // gives false.
                    return (s.ToLower()=="true"?true:false);
                }

                if (t.Equals(typeof(int)))
                {
                    int res = 0;
                    // Numbers are read with the invariant culture, the same culture OptionToString
                    // writes with, so "1.5" parses the same under every machine locale.
                    if (int.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, out res))
                    {
                        return res;
                    }
                }

                else if (t.Equals(typeof(long)))
                {
                    long res = 0;
                    if (long.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, out res))
                    {
                        return res;
                    }
                }

                else if (t.Equals(typeof(float)))
                {
                    float res = 0;
                    if (float.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out res))
                    {
                        return res;
                    }
                }

                else if (t.Equals(typeof(double)))
                {
                    double res = 0;
                    if (double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out res))
                    {
                        return res;
                    }

                }
                else
                {
                    if (t.Equals(typeof(Color)))
                    {
                        // A color string that cannot be parsed leaves the result black instead of
                        // throwing.
                        Color res = Color.Black;
                        try
                        {
                            res = ColorTranslator.FromHtml(s);
                        }
                        catch { }
                        return res;
                    }


                    try
                    {
                        // Other types, enums included, go here: an empty string yields a default
                        // instance from Activator, and other text goes to
                        // Serialization.Deserialize. Any exception returns the original string.
                        if (string.IsNullOrEmpty(s))
                        {
                            return Activator.CreateInstance(t);
                        }
                        else
                        {
                            return Serialization.Deserialize(s, t, null);
                        }

                    }
                    catch
                    {
                        return s;
                    }
                }
            }
            return "";
        }

        /// <summary>
        /// Converts an object to a string, including an input that is an enumeration
        /// </summary>
        /// <param name="s">Input object</param>
        /// <returns>Input object converted to a string</returns>
        public static string OptionToString(object s)
        {
            //Returns object converted to string

            if (s!=null)
            {
                // An enum is mapped to its underlying type, so an int-based enum member with value
                // 2 is written as "2".
                Type t = s.GetType();
                if (t.IsEnum)
                {
                    //If the object is of enumerated type, return underlying type to check later
                    t = Enum.GetUnderlyingType(t);
                }

                if (t.Equals(typeof(string)))
                {
                    return (string) s ;                   
                }

                if (t.Equals(typeof(bool)))
                {
                    // Booleans are written in lower case, which ParseOption reads back without
                    // regard to case.
                    if (!(bool)s)
                    {
                        return "false";
                    }
                    return "true";
                }

                // Each numeric branch formats with the invariant culture, so 1.5 is written as
                // "1.5" whatever the current locale is.
                if (t.Equals(typeof(int)))
                {
                    int stored = Convert.ToInt32(s);
                    return stored.ToString(CultureInfo.InvariantCulture);
                }

                if (t.Equals(typeof(long)))
                {
                    long stored = Convert.ToInt64(s);
                    return stored.ToString(CultureInfo.InvariantCulture);
                }

                if (t.Equals(typeof(float)))
                {
                    float stored = Convert.ToSingle(s);
                    return stored.ToString(CultureInfo.InvariantCulture);
                }

                if (t.Equals(typeof(double)))
                {
                    double stored = Convert.ToDouble(s);
                    return stored.ToString(CultureInfo.InvariantCulture);
                }

                if (t.Equals(typeof(Color)))
                {
                    // A color becomes "#RRGGBB" and its alpha channel is dropped.
                    return ColorToHex((Color)s);
                }

                // If it's not listed above, attempt to serialize here, otherwise return nothing
                try
                {
                    // Any other type goes to the Serialization helper, and if that fails, the
                    // object's ToString text is used.
                    return Serialization.Serialize(s, false);
                }
                catch
                {
                    return s.ToString(); //Again default
                }
            }

            // Null input gives an empty string.
            return "";

        }

        public static string ColorToHex(Color color)
        {
            // Each channel becomes two upper-case hex digits, so red 255, green 128 and blue 0
            // give "#FF8000".
            return "#" + color.R.ToString("X2") + color.G.ToString("X2") + color.B.ToString("X2");
        }

        /// <summary>
        /// Returns ElementType mapping for the provided key
        /// </summary>
        /// <param name="k">Key to match</param>
        /// <returns>ElementType if found, TEXT_EDIT_STR if not found</returns>
        /// 
        public static ElementType Type2ElemetType(KeyData k)
        {
            if (k != null)
            {
                
                // A non-empty choice list takes precedence over the key type.
                if(k.Values!=null && k.Values.Count>0)
                {
                //Check for multi-select as preferred datatype if multiple values are provided
                //Select option determined by a ";" delimiter added 
                    if (k.Value.Contains(";") || k.Value.ToLower().Contains("%3b") || k.Value.ToLower().Contains("%#59"))
                    {
                        return ElementType.SELECT_MULTI;
                    }
                    else
                    {
                       return ElementType.SELECT_SGL;
                    }
                }
                Type t = k._keyType;
                if (t != null)
                {
                    // An enum is resolved to its underlying type, so an int-based enum maps to INT
                    // rather than to a selection.
                    if (t.IsEnum)
                    {
                        //If the object is of enumerated type, return underlying type to check later
                        t = Enum.GetUnderlyingType(t);
                    }

                    if (t.Equals(typeof(string)))
                    {
                        return ElementType.TEXT_EDIT_STR;
                    }

                    if (t.Equals(typeof(bool)))
                    {
                        return ElementType.BOOL;
                    }

                    if (t.Equals(typeof(int)) || t.Equals(typeof(long)) || t.Equals(typeof(short)))
                    {
                         return ElementType.INT;
                    }

                    if (t.Equals(typeof(Single)) || t.Equals(typeof(double)) || t.Equals(typeof(float)) || t.Equals(typeof(decimal)))
                    {
                        return ElementType.DOUBLE;
                    }
                    if (t.Equals(typeof(Color)))
                    {
                        return ElementType.COLOR;
                    }

                    if (t.Equals(typeof(DateTime)))
                    {
                        return ElementType.DATE_EDIT_STR;
                    }

                }
            }
           
            // A null key, a key without a type, or a type not listed above falls back to a plain
            // text editor.
            return ElementType.TEXT_EDIT_STR; //defualt

        }
        #endregion

        public override string ToString()
        {
            // Shows the raw stored value, so a multi-select appears as its ';'-joined string.
            return _keyName + " = " + _value;
        }

   
    }
}
