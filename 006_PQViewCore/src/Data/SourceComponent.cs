namespace PQView.Core.Data
{
    using System;
    using System.Collections.Generic;
    using System.Runtime.Serialization;
    using System.Xml.Serialization;

    /// <summary>
    /// Source Data.
    /// </summary>
    public class SourceComponent
    {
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
        /// Gets or sets Source Type.
        /// </summary>
        [DataMember]
        public Type SourceType { get; set; }

        /// <summary>
        /// Gets or sets Name.
        /// </summary>
        [DataMember]
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets Description.
        /// </summary>
        [DataMember]
        public string Description { get; set; }

        /// <summary>
        /// Gets or sets Rank.
        /// </summary>
        [DataMember]
        [XmlIgnore]
        public int Rank { get; set; }

        /// <summary>
        /// Gets or sets parent ID.
        /// </summary>
        [DataMember]
        public int parentID { get; set; }

        /// <summary>
        /// Gets or sets Specification.
        /// </summary>
        [DataMember]
        public string Specification { get; set; }

        /// <summary>
        /// Gets or sets Editable Fields.
        /// </summary>
        public Config.ConfigData EditableFields { get; set; }

        /// <summary>
        /// Gets or sets Computer ID.
        /// </summary>
        [DataMember]
        public string ComputerID { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether it's active.
        /// </summary>
        [DataMember]
        public bool Active { get; set; }

        /// <summary>
        /// Gets or sets characteristics.
        /// </summary>
        [DataMember]
        public int Characteristics { get; set; }

        /// <summary>
        /// Gets EditID.
        /// </summary>
        [XmlIgnore]
        [DataMember]
        public string EditID
        {
            get
            {
                // Two-part key of connection and source id, such as "3-8", used to tell components
                // apart.
                return this.ConnId.ToString() + '-' + this.SourceId.ToString();
            }
        }

        /// <summary>
        /// Gets or sets PropertyValues.
        /// </summary>
        [DataMember]
        public List<SourcePropertyValue> PropertyValues { get; set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="SourceComponent"/> class.
        /// </summary>
        public SourceComponent()
        {
            // PropertyValues starts as an empty list so callers can add items without a null
            // check; SourceType stays null with this constructor.
            this.PropertyValues = new List<SourcePropertyValue>();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SourceComponent"/> class.
        /// </summary>
        /// <param name="sourceType">the type of source.</param>
        public SourceComponent(Type sourceType)
        {
            // SourceType is stored as given, including null; the list is created here as it is in
            // the default constructor.
            this.SourceType = sourceType;
            this.PropertyValues = new List<SourcePropertyValue>();
        }
    }
}
