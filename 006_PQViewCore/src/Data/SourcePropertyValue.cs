namespace PQView.Core.Data
{
    using System;
    using System.Runtime.Serialization;
    using System.Xml.Serialization;

    /// <summary>
    /// Source property value.
    /// </summary>
    [DataContract]
    [Serializable]
    public class SourcePropertyValue
    {
        /// <summary>
        /// Private field for value number.
        /// </summary>
        private double _valueNumber;

        /// <summary>
        /// Private field for value text.
        /// </summary>
        private string _valueText;

        /// <summary>
        /// Private field for value object.
        /// </summary>
        private object _valueObject;

        /// <summary>
        /// Gets or sets Connection ID.
        /// </summary>
        [DataMember]
        public int ConnId { get; set; }

        /// <summary>
        /// Gets or sets Source ID.
        /// </summary>
        [DataMember]
        public int SourceId { get; set; }

        /// <summary>
        /// Gets or sets source name.
        /// </summary>
        [DataMember]
        public string SourceName { get; set; }

        /// <summary>
        /// Gets or sets Source Property ID.
        /// </summary>
        [DataMember]
        public int SourcePropertyId { get; set; }

        /// <summary>
        /// Gets or sets source property name.
        /// </summary>
        [DataMember]
        public string SourcePropertyName { get; set; }

        /// <summary>
        /// Gets or sets WhenStart.
        /// </summary>
        [DataMember]
        public DateTime WhenStart { get; set; }

        /// <summary>
        /// Gets or sets WhenEnd.
        /// </summary>
        [DataMember]
        public DateTime WhenEnd { get; set; }

        /// <summary>
        /// Gets or sets Value Number.
        /// </summary>
        [DataMember]
        public double ValueNumber
        {
            get
            {
                return this._valueNumber;
            }

            set
            {
                this._valueNumber = value;
                // A zero value never overwrites ValueText, so text that parses to 0, or does not
                // parse, is kept as entered rather than replaced by "0".
                if (this._valueNumber != 0 && this.ValueText != this._valueNumber.ToString())
                {
                    // Writing ValueText calls back into this setter once, but the text then equals
                    // the number's string, so the recursion stops there.
                    this.ValueText = this._valueNumber.ToString();
                }
            }
        }

        /// <summary>
        /// Gets or sets Value Text.
        /// </summary>
        [DataMember]
        public string ValueText
        {
            get
            {
                return this._valueText;
            }

            set
            {
                // Text is stored first; an unparsable or null string makes TryParse leave num at
                // 0, which the ValueNumber setter then ignores.
                this._valueText = value;
                double num = 0;
                // Parsing uses the current culture, so text written with a different decimal
                // separator may parse to another number or to 0.
                double.TryParse(this._valueText, out num);
                this.ValueNumber = num;
            }
        }

        /// <summary>
        /// Gets or sets Value Object.
        /// </summary>
        [DataMember]
        [XmlIgnore]
        public object ValueObject
        {
            get
            {
                return this._valueObject;
            }

            set
            {
                this._valueObject = value;
                this.ValueText = value?.ToString();
            }
        }

        /// <summary>
        /// Gets EditID.
        /// </summary>
        [DataMember]
        [XmlIgnore]
        public string EditID
        {
            get
            {
                // Three-part key of connection, source and property id, such as "3-8-42".
                return this.ConnId.ToString() + '-' + this.SourceId.ToString() + '-' + this.SourcePropertyId.ToString();
            }

            private set
            {
            }
        }
    }
}
