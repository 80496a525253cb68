namespace PQView.Core.Data
{
    using System;
    using System.Collections.Generic;
    using System.Runtime.Serialization;
    using System.Xml.Serialization;

    /// <summary>
    /// Site Property.
    /// </summary>
    [DataContract]
    [Serializable]
    public class SiteProperty
    {
        /// <summary>
        /// Gets or sets Connection ID.
        /// </summary>
        [DataMember]
        public int ConnId { get; set; }

        /// <summary>
        /// Gets or sets Site Property ID.
        /// </summary>
        [DataMember]
        public int SitePropertyId { get; set; }

        /// <summary>
        /// Gets or sets Name.
        /// </summary>
        [DataMember]
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets Tag.
        /// </summary>
        public string Tag { get; set; }

        /// <summary>
        /// Gets or sets Desc.
        /// </summary>
        [DataMember]
        public string Desc { get; set; }

        /// <summary>
        /// Gets or sets Rank.
        /// </summary>
        [DataMember]
        [XmlIgnore]
        public int Rank { get; set; }

        /// <summary>
        /// Gets or sets "Default Value Text".
        /// </summary>
        [DataMember]
        public string DefaultValueText { get; set; }

        /// <summary>
        /// Gets or sets Parent ID.
        /// </summary>
        [DataMember]
        public int parentID { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether it is possible to assign a default value.
        /// </summary>
        [DataMember]
        public bool CanAssignDefault { get; set; }

        /// <summary>
        /// Gets or sets Parent object.
        /// </summary>
        public SiteProperty Parent { get; set; }

        /// <summary>
        /// Gets or sets Children.
        /// </summary>
        public List<SiteProperty> Children { get; set; }

        /// <summary>
        /// Gets or sets Values.
        /// </summary>
        public List<SitePropertyValue> Values { get; set; }

        /// <summary>
        /// Gets EditID.
        /// </summary>
        [XmlIgnore]
        [DataMember]
        public string EditID
        {
            get
            {
                // Key has two parts, connection and property id, such as "3-42", unlike the
                // three-part key on property values.
                return this.ConnId.ToString() + '-' + this.SitePropertyId.ToString();
            }

            private set
            {
            }
        }

        /// <summary>
        /// Equals.
        /// </summary>
        /// <param name="obj">
        /// Site Property.
        /// </param>
        /// <returns>
        /// Value indicating whether objects are equal or not.
        /// </returns>
        public bool Equals(SiteProperty obj)
        {
            // Throws NullReferenceException when obj is null; only the object overload guards
            // against null. DefaultValueText, parentID, CanAssignDefault, Parent, Children and
            // Values do not take part in the comparison.
            return 
                obj.ConnId == this.ConnId && 
                obj.SitePropertyId == this.SitePropertyId && 
                obj.Name == this.Name && 
                obj.Tag == this.Tag && 
                obj.Desc == this.Desc && 
                obj.Rank == this.Rank;
        }

        /// <summary>
        /// equals.
        /// </summary>
        /// <param name="obj">
        /// the <see cref="object"/> .
        /// </param>
        /// <returns>
        /// a value indicating if equal or nt.
        /// </returns>
        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }

            // Exact type match, so an instance of a derived type never equals a base instance even
            // when all compared fields match.
            if (obj.GetType() != this.GetType())
            {
                return false;
            }

            // Reference check comes after the type test; it only skips the field comparison and
            // does not change the result.
            if (ReferenceEquals(this, obj))
            {
                return true;
            }

            return this.Equals((SiteProperty)obj);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                return (this.ConnId * 397) ^ this.SitePropertyId;
            }
        }

        /// <summary>
        /// Clone.
        /// </summary>
        /// <returns>
        /// Clone of an object. 
        /// </returns>
        public SiteProperty Clone()
        {
            // Shallow copy: Children, Values and Parent refer to the same objects as the source,
            // so changing those lists through the clone also changes the original.
            return new SiteProperty()
                           {
                               CanAssignDefault = this.CanAssignDefault, 
                               Children = this.Children, 
                               ConnId = this.ConnId, 
                               DefaultValueText = this.DefaultValueText, 
                               Desc = this.Desc, 
                               Name = this.Name, 
                               Parent = this.Parent,
                               parentID = this.parentID,
                               Rank = this.Rank, 
                               SitePropertyId = this.SitePropertyId,
                               Tag = this.Tag,
                               Values = this.Values
                           };   
        }
    }
}
