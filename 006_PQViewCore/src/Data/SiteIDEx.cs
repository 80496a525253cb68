namespace PQView.Core.Data
{
    using System.Runtime.Serialization;

    /// <summary>
    /// Site Operations.
    /// </summary>
    [DataContract]
    public class SiteIDEx
    {
        /// <summary>
        /// Gets or sets connection id.
        /// </summary>
        [DataMember]
        public int ConnectionID;
        
        /// <summary>
        /// Gets or sets id.
        /// </summary>
        [DataMember]
        public int ID;        
        
        /// <summary>
        /// Gets or sets name.
        /// </summary>
        [DataMember]
        public string Name;

        /// <summary>
        /// Initializes a new instance of the <see cref="SiteIDEx"/> class.
        /// </summary>
        /// <param name="conn">the conn.</param>
        /// <param name="id">the id.</param>
        public SiteIDEx(int conn, int id)
        {
            // Both parts of the key are set here; Name is left null until a caller assigns it, and
            // it plays no part in equality or hashing.
            this.ConnectionID = conn;
            this.ID = id;
        }

        /// <summary>
        /// equals.
        /// </summary>
        /// <param name="obj">
        /// the <see cref="object"/>.
        /// </param>
        /// <returns>
        /// a value indicating whether equal or not.
        /// </returns>
        public override bool Equals(object obj)
        {
            // The as cast yields null for null input and for any object that is not a SiteIDEx, so
            // both cases return false below.
            SiteIDEx b = obj as SiteIDEx;
            if (b == null)
            {
                return false;
            }

            // Equality uses only the connection and site ids, so two instances with different
            // names for the same site compare equal.
            return (b.ConnectionID == this.ConnectionID) &&
                   (b.ID == this.ID);
        }

        /// <summary>
        /// gets hash code.
        /// </summary>
        /// <returns>
        /// the hash code.
        /// </returns>
        public override int GetHashCode()
        {
            // XOR of the two ids keeps the hash consistent with Equals; swapped pairs such as (1,
            // 2) and (2, 1) hash alike, and equal ids give zero.
            return this.ConnectionID.GetHashCode() ^ this.ID.GetHashCode();
        }
    }
}
