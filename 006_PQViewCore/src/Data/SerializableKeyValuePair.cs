using System;
using System.Xml.Serialization;
using System.Runtime.Serialization;

namespace PQView.Core.Data
{
	/// <summary>
	/// An XML Serializable and DataContract version of KeyValuePair
	/// </summary>
	/// <typeparam name="TKey">The type of the key.</typeparam>
	/// <typeparam name="TValue">The type of the value.</typeparam>

	[Serializable]
	[DataContract(Name = "KVP")]
	[XmlType("KVP")]
	public class SerializableKeyValuePair<TKey, TValue>
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="SerializableKeyValuePair&lt;TKey, TValue&gt;"/> class.
		/// </summary>
		public SerializableKeyValuePair()
		{		
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="SerializableKeyValuePair&lt;TKey, TValue&gt;"/> class.
		/// </summary>
		/// <param name="key">The key.</param>
		/// <param name="value">The value.</param>
		public SerializableKeyValuePair(TKey key, TValue value)
		{
			// The constructor taking a key and value is for code. Serializers use the
			// parameterless one and the public setters.
			Key = key;
			Value = value;
		}

		/// <summary>
		/// Gets or sets the key.
		/// </summary>
		/// <value>
		/// The key.
		/// </value>
		[DataMember]
		public TKey Key { get; set; }

		/// <summary>
		/// Gets or sets the value.
		/// </summary>
		/// <value>
		/// The value.
		/// </value>
		[DataMember]
		public TValue Value { get; set; }

		/// <summary>
		/// Returns a <see cref="System.String" /> that represents this instance.
		/// </summary>
		/// <returns>
		/// A <see cref="System.String" /> that represents this instance.
		/// </returns>
		public override string ToString()
		{
			// A null reference-type Value throws here. The key is not shown.
			return Value.ToString();
		}
	}
}
