/*
 * User account record exposed as a data contract, holding credentials, locale, lockout and address
 * details, with role, group and two-factor data that XmlSerializer skips. AddressDetails creates
 * an empty Address on first read, so it never returns null. UserCollection indexes users by the
 * string form of UserGuid, so lookups need that string rather than the Guid.
 */
using System;
using System.Runtime.Serialization;
using System.Xml.Serialization;
using System.Collections.Generic;

namespace Cybevex.Model
{
    [DataContract]
    [Serializable]
    public class User
    {
        private Address m_Address;

        [DataMember]
        public int UserId { get; set; }
        [DataMember]
        public Guid UserGuid { get; set; }
        [DataMember]
        public string Username { get; set; }
        [DataMember]
        public bool IsGuest { get; set; }

        [DataMember]
        public string Password { get; set; }
        [DataMember]
        public Guid BusinessUnitGuid { get; set; }
        [DataMember]
        public string Culture { get; set; }
        [DataMember]
        public string Language { get; set; }
        [DataMember]
        public string Timezone { get; set; }
        [DataMember]
        public string SelectedTheme { get; set;}
        [DataMember]
        public bool ChangePassword { get; set; }
        [DataMember]
        public int PasswordFormat { get; set; }
        [DataMember]
        public string PasswordSalt { get; set; }
        [DataMember]
        public bool IsDisabled { get; set; }

        [DataMember]
        public bool IsWindowsUser { get; set; }

        [DataMember]
        public int AddressId { get; set; }

        [DataMember]
        public virtual Address AddressDetails 
        { 
            get 
            { 
                // Creating the address lazily means that even after setting null, a read yields a
                // fresh Address instead of null.
                if (m_Address == null) { m_Address = new Address(); }
                return m_Address; 
            } 
            set 
            { 
                m_Address = value; 
            } 
        }

        [DataMember]
        public int InvalidLogonAttempts { get; set; }
        [DataMember]
        public DateTime PasswordSetUtc { get; set; }
        [DataMember]
        public DateTime? LockedUntilUtc { get; set; }
        [DataMember]
        public DateTime? EulaAcceptanceUtc { get; set; }
        [XmlIgnore]
        public string TwoFactorSecret { get; set; }
        /// <summary>
        /// Derived only from TwoFactorSecret: a null or empty secret gives false.
        /// </summary>
        [XmlIgnore]
        public bool IsTwoFactor { get { return !String.IsNullOrEmpty(TwoFactorSecret); } }
        [XmlIgnore]
        public virtual List<Role> Roles { get; set; }
        [XmlIgnore]
        public virtual List<Group> Groups { get; set; }
        [XmlIgnore]
        public bool IsTemporaryUser { get; set; }
        [XmlIgnore]
        public int? CurrentAnswerFileId { get; set; }
    }

    [Serializable]
    public class UserCollection : System.Collections.ObjectModel.KeyedCollection<string, User>
    {
        /// <summary>
        /// Guid.ToString() uses the "D" format, 32 lowercase hex digits with hyphens, so a key
        /// written in any other format will not match.
        /// </summary>
        protected override string GetKeyForItem(User item)
        {
            return item.UserGuid.ToString();
        }
    }
}
