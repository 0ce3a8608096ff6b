/*
 * Holds a contact's name, contact details and two address blocks: plain fields and Street-prefixed
 * fields. The class is marked for both binary and data contract serialization. The constructor
 * sets every string to empty, so a fresh instance has no null strings. Most strings carry
 * DisplayFormat(ConvertEmptyStringToNull = false), so an empty value bound to them stays empty
 * rather than becoming null. Clone copies each scalar member into a new instance but leaves the
 * Users and Groups collections unset, so a clone starts with them null.
 */
using System;
using System.Xml.Serialization;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;

namespace Cybevex.Model
{
	/// <summary>
	/// Address object
	/// </summary>
	[Serializable]
    [DataContract]
    public class Address
	{
        /// <summary>
        /// Not set by the constructor, so a new instance has 0 until assigned; Clone carries it
        /// over unchanged.
        /// </summary>
        [DataMember]
		public int AddressId { get; set; }

        [DataMember]
        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string Prefix { get; set; }
		
		/// <summary>
		/// FirstName and LastName lack the DisplayFormat attribute the other strings have, so model
		/// binding may turn an empty posted value into null for these two.
		/// </summary>
		[DataMember]
        public string FirstName { get; set; }
		
		[DataMember]
        public string LastName { get; set; }

        [DataMember]
        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string JobTitle { get; set; }

        [DataMember]
        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string Organisation { get; set; }

        [DataMember]
        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string PhoneNumber { get; set; }

        [DataMember]
        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string FaxNumber { get; set; }

        [DataMember]
        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string Email { get; set; }

        [DataMember]
        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string Address1 { get; set; }

        [DataMember]
        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string Address2 { get; set; }

        [DataMember]
        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string Suburb { get; set; }

        [DataMember]
        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string State { get; set; }

        [DataMember]
        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string Postcode { get; set; }

        [DataMember]
        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string Country { get; set; }
        
        [DataMember]
        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string FullName { get; set; }

        [DataMember]
        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string StreetAddress1 { get; set; }

        [DataMember]
        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string StreetAddress2 { get; set; }

        [DataMember]
        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string StreetSuburb { get; set; }

        [DataMember]
        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string StreetState { get; set; }

        [DataMember]
        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string StreetPostcode { get; set; }

        [DataMember]
        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string StreetCountry { get; set; }

        /// <summary>
        /// Plain flag that Clone copies; the constructor sets it to false, which is also its
        /// default.
        /// </summary>
        [DataMember]
        public bool EmailIndividualMembers { get; set; }

        /// <summary>
        /// XmlIgnore keeps this out of XmlSerializer output, and with no DataMember the data
        /// contract serializer skips it too.
        /// </summary>
        [XmlIgnore]

        public virtual ICollection<User> Users { get; set; }

        [XmlIgnore]

        public virtual ICollection<Group> Groups { get; set; }

        /// <summary>
        /// Every string is set to String.Empty, so code reading a new Address can call string
        /// methods on any field without a null check.
        /// </summary>
        public Address()
        {
            Prefix = String.Empty;
            FirstName = String.Empty;
            LastName = String.Empty;
            JobTitle = String.Empty;
            Organisation = String.Empty;
            PhoneNumber = String.Empty;
            FaxNumber = String.Empty;
            Email = String.Empty;
            Address1 = String.Empty;
            Address2 = String.Empty;
            Suburb = String.Empty;
            State = String.Empty;
            Postcode = String.Empty;
            Country = String.Empty;
            FullName = String.Empty;

            StreetAddress1 = String.Empty;
            StreetAddress2 = String.Empty;
            StreetSuburb = String.Empty;
            StreetState = String.Empty;
            StreetPostcode = String.Empty;
            StreetCountry = String.Empty;

            EmailIndividualMembers = false;
        }

        /// <summary>
        /// The copy shares string references with the source, which is harmless because strings are
        /// immutable. Users and Groups are not copied, so the clone has null collections whatever
        /// the source held.
        /// </summary>
        public Address Clone()
        {
            return new Address() { AddressId = this.AddressId, 
                Prefix = this.Prefix, 
                FirstName = this.FirstName, 
                LastName = this.LastName, 
                JobTitle = this.JobTitle, 
                Organisation = this.Organisation, 
                PhoneNumber = this.PhoneNumber, 
                FaxNumber = this.FaxNumber, 
                Email = this.Email, 
                Address1 = this.Address1,
                Address2 = this.Address2,
                Suburb = this.Suburb, 
                State = this.State,
                Postcode = this.Postcode,
                Country = this.Country,
                FullName = this.FullName,

                StreetAddress1 = this.StreetAddress1,
                StreetAddress2 = this.StreetAddress2,
                StreetSuburb = this.StreetSuburb,
                StreetState = this.StreetState,
                StreetPostcode = this.StreetPostcode,
                StreetCountry = this.StreetCountry,

                EmailIndividualMembers = this.EmailIndividualMembers };
        }
    }
}
