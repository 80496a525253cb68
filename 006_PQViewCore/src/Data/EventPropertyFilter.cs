/*
 * Holds a filter for one event property, identified by name and id, with a text comparison and a
 * numeric comparison. The operators are stored as ints taken from the two nested enums, and the
 * Description attributes supply each operator's display symbol.
 */
using System;
using System.ComponentModel;
using System.Runtime.Serialization;

namespace PQView.Core.Data
{
    /// <summary>
    /// This class constains filter to be applied to a specific EventProperty.
    /// </summary>
    [DataContract(Name = "EventPropertyFilter")]
    [Serializable]
    public class EventPropertyFilter
    {
        [DataMember(Name = "PropertyName")]
        public string PropertyName = string.Empty;

        [DataMember(Name = "PropertyID")]
        public int PropertyID;

        [DataMember(Name = "Description")]
        public string Description = string.Empty;

        /// <summary>
        /// The two enums number their operators differently: Equal is 1 as a numeric operator but 0
        /// as a text operator, and NotEqual is the reverse, so each int must be read against its
        /// own enum.
        /// </summary>
        [DataMember(Name = "ValueTextOperator")]
        public int ValueTextOperator = (int)StringFilterOperators.NotEqual;

        [DataMember(Name = "ValueText")]
        public string ValueText;

        /// <summary>
        /// Serialized under the name OperatorNumber rather than the field name; the value it
        /// compares, ValueNumber, is kept as a string.
        /// </summary>
        [DataMember(Name = "OperatorNumber")]
        public int ValueNumberOperator = (int)NumericFilterOperators.Equal;

        [DataMember(Name = "ValueNumber")]
        public string ValueNumber;

        public enum NumericFilterOperators
        {
            [Description("≠")]
            NotEqual = 0,
            [Description("=")]
            Equal = 1,
            [Description("<")]
            Less = 2,
            [Description("≤")]
            LessEqual = 3,
            [Description(">")]
            Greater = 4,
            [Description("≥")]
            GreaterEqual = 5
        }

        public enum StringFilterOperators
        {
            [Description("=")]
            Equal = 0,
            [Description("≠")]
            NotEqual = 1,
            [Description("~")]
            Like = 2,
            [Description("<")]
            LessThan = 3,
            [Description("≤")]
            LessThanEqual = 4,
            [Description(">")]
            GreaterThan = 5,
            [Description("≥")]
            GreaterThanEqual = 6
        }
    }
}
