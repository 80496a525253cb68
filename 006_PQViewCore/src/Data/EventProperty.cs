/*
 * Describes one kind of event property by id, name and description; the parameterless constructor
 * serves serializers and object initializers, while the other fills all three values at once.
 */
using System;
using System.Runtime.Serialization;

namespace PQView.Core.Data
{
    [DataContract(Name = "EventProperty")]
    [Serializable]
    public class EventProperty
    {
        public EventProperty()
        {
        }

        /// <summary>
        /// Stores the arguments as given, without checking for null names or duplicate ids.
        /// </summary>
        public EventProperty(int id, string name, string description)
        {
            Id = id;
            Name = name;
            Description = description;
        }

        /// <summary>
        /// Event property ID.
        /// </summary>
        [DataMember(Name = "Id")]
        public int Id { get; set; }

        /// <summary>
        /// Event property name.
        /// </summary>
        [DataMember(Name = "Name")]
        public string Name { get; set; }

        /// <summary>
        /// Event property description.
        /// </summary>
        [DataMember(Name = "Description")]
        public string Description { get; set; }
    }
}
