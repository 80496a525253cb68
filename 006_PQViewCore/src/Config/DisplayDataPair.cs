/*
 * Pairs the text shown to the user with the value that is actually stored. Both serializers write
 * it under the DisplayValue name, with Display and Value as its elements.
 */
using System;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace PQView.Core.Config
{
    [Serializable]
    [DataContract(Name = "DisplayValue")]
    [XmlRoot("DisplayValue")]
    public class DisplayDataPair
    {
        private string m_DisplayValue;
        private string m_DataValue;

        [DataMember(Name="Display")]
        [XmlElement("Display")]
        public string DisplayValue {get { return m_DisplayValue; } set { m_DisplayValue = value; }}

        [DataMember(Name = "Value")]
        [XmlElement("Value")]
        public string DataValue {get{return m_DataValue;}set { m_DataValue = value; }}

        public DisplayDataPair(string disp, string data)
        {
            DisplayValue = disp;
            DataValue = data;

        }

        /// <summary>
        /// XML serialization needs this parameterless constructor, and it starts both strings as
        /// empty rather than null.
        /// </summary>
        public DisplayDataPair()
        {
            DisplayValue = "";
            DataValue = "";

        }

        public override string ToString()
        {
            // Example: display text High and value 2 give "High" = "2", with the quotes included.
            return "\"" + DisplayValue + "\" = \"" + DataValue + "\"";
        }

    }

 }
