/*
 * Carries only an id, a name and a description. ProfileDescriptors uses it as a light summary in
 * place of a full Profile with its permissions, resources and users.
 */
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;

namespace PQView.Core.AdminData
{
    [DataContract(Name="descriptor")]
    public class Descriptor
    {
        [DataMember(Name="id", Order=0)]
        public int DescriptorId { get; set; }

        [DataMember(Name="name", Order=1)]
        [Display(Name="Name")]
        public string DescriptorName { get; set; }

        [DataMember(Name="description", Order=2)]
        [Display(Name="Description")]
        public string DescriptorDescription { get; set; }

        public Descriptor()
        {
        }

        /// <summary>
        /// Assigns all three values as given, with no checks.
        /// </summary>
        public Descriptor(int id, string name, string description)
        {
            DescriptorId = id;
            DescriptorName = name;
            DescriptorDescription = description;
        }
    }
}
