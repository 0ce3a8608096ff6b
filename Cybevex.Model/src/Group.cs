/*
 * A user group within a business unit, with system, external and auto-assign flags, roles, users,
 * folders and an address.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Cybevex.Model
{
	[Serializable]
	[DataContract]
	public class Group
	{
		public const int NameMaxLength = 100;

		public Group()
		{
			// Roles starts as an empty collection, but Users and Folders stay null until assigned.
			this.Roles = new RoleCollection();
		}

		[DataMember]
		public int GroupId { get; set; }

		[DataMember]
		public Guid GroupGuid { get; set; }

		[DataMember]
		public Guid BusinessUnitGuid { get; set; }

		[DataMember]
		public string Name { get; set; }

		[DataMember]
		public bool IsExternalGroup { get; set; }

		[DataMember]
		public bool IsAutoAssigned { get; set; }

		/// <summary>
		/// With XmlIgnore and no DataMember, Users is left out of both XML and data-contract
		/// serialization.
		/// </summary>
		[XmlIgnore]
		public virtual List<User> Users { get; set; }

		[DataMember]
		public bool IsSystemGroup { get; set; }

		[DataMember]
		public RoleCollection Roles { get; set; }

        [XmlIgnore]
        public virtual List<Folder> Folders { get; set; }

        [DataMember]
        public int AddressId { get; set; }

        Address m_Address;
        /// <summary>
        /// The first read creates an empty Address, so the getter never returns null; setting null
        /// makes the next read create a new one. It is not a data member.
        /// </summary>
        public virtual Address AddressDetails
        {
            get
            {
                if (m_Address == null)
                {
                    m_Address = new Address();
                }

                return m_Address;
            }
            set
            {
                m_Address = value;
            }
        }
    }
}
