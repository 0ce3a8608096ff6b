/*
 * Named variables with an integer type id, and a collection keyed by Name that starts filled with
 * 81 built-in names, each with type id 0. KeyedCollection throws on a duplicate key, so adding any
 * of these names again fails.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public class Variable
    {
        public string Name { get; set; }
        public int TypeId { get; set; } // datatype of variable. default to string

        public Variable()
        {
        }

        public Variable(string name)
        {
            Name = name;
        }

        public Variable(string name, int typeId)
        {
            Name = name;
            TypeId = typeId;
        }
    }

    [Serializable]
    public class VariableCollection : System.Collections.ObjectModel.KeyedCollection<string, Variable>
    {
        /// <summary>
        /// Keys use the default string comparer, so lookups are case-sensitive: "Date" is found but
        /// "date" is not.
        /// </summary>
        protected override string GetKeyForItem(Variable item)
        {
            return item.Name;
        }

        /// <summary>
        /// Each new collection adds the same 81 entries in this order, which is also their index
        /// order; callers may append further names but not these ones again.
        /// </summary>
        public VariableCollection()
        {
            // Creator entries cover identity, name parts and contact details, then street and
            // postal addresses of six parts each.
            Add(new Variable("Creator ID", 0));
            Add(new Variable("Creator Name", 0));
            Add(new Variable("Creator Prefix", 0));
            Add(new Variable("Creator First Name", 0));
            Add(new Variable("Creator Last Name", 0));
            Add(new Variable("Creator Full Name", 0));
            Add(new Variable("Creator Salutation", 0));
            Add(new Variable("Creator Title", 0));
            Add(new Variable("Creator Organisation", 0));
            Add(new Variable("Creator Phone Number", 0));
            Add(new Variable("Creator Fax Number", 0));
            Add(new Variable("Creator Email Address", 0));
            Add(new Variable("Creator Street Address 1", 0));
            Add(new Variable("Creator Street Address 2", 0));
            Add(new Variable("Creator Street Suburb", 0));
            Add(new Variable("Creator Street State", 0));
            Add(new Variable("Creator Street Postcode", 0));
            Add(new Variable("Creator Street Country", 0));
            Add(new Variable("Creator Postal Address 1", 0));
            Add(new Variable("Creator Postal Address 2", 0));
            Add(new Variable("Creator Postal Suburb", 0));
            Add(new Variable("Creator Postal State", 0));
            Add(new Variable("Creator Postal Postcode", 0));
            Add(new Variable("Creator Postal Country", 0));
            // The user block matches the creator block but adds User Guid after User ID, and ends
            // with two language entries.
            Add(new Variable("User ID", 0));
            Add(new Variable("User Guid", 0));
            Add(new Variable("User Name", 0));
            Add(new Variable("User Prefix", 0));
            Add(new Variable("User First Name", 0));
            Add(new Variable("User Last Name", 0));
            Add(new Variable("User Full Name", 0));
            Add(new Variable("User Salutation", 0));
            Add(new Variable("User Title", 0));
            Add(new Variable("User Organisation", 0));
            Add(new Variable("User Phone Number", 0));
            Add(new Variable("User Fax Number", 0));
            Add(new Variable("User Email Address", 0));
            Add(new Variable("User Street Address 1", 0));
            Add(new Variable("User Street Address 2", 0));
            Add(new Variable("User Street Suburb", 0));
            Add(new Variable("User Street State", 0));
            Add(new Variable("User Street Postcode", 0));
            Add(new Variable("User Street Country", 0));
            Add(new Variable("User Postal Address 1", 0));
            Add(new Variable("User Postal Address 2", 0));
            Add(new Variable("User Postal Suburb", 0));
            Add(new Variable("User Postal State", 0));
            Add(new Variable("User Postal Postcode", 0));
            Add(new Variable("User Postal Country", 0));
            Add(new Variable("User Language", 0));
            Add(new Variable("User Language-Culture", 0));
            // The group block holds ID, Guid, Name, Organisation, contact details and both address
            // sets, with no name parts.
            Add(new Variable("User Group ID", 0));
            Add(new Variable("User Group Guid", 0));
            Add(new Variable("User Group Name", 0));
            Add(new Variable("User Group Organisation", 0));
            Add(new Variable("User Group Phone Number", 0));
            Add(new Variable("User Group Fax Number", 0));
            Add(new Variable("User Group Email Address", 0));
            Add(new Variable("User Group Street Address 1", 0));
            Add(new Variable("User Group Street Address 2", 0));
            Add(new Variable("User Group Street Suburb", 0));
            Add(new Variable("User Group Street State", 0));
            Add(new Variable("User Group Street Postcode", 0));
            Add(new Variable("User Group Street Country", 0));
            Add(new Variable("User Group Postal Address 1", 0));
            Add(new Variable("User Group Postal Address 2", 0));
            Add(new Variable("User Group Postal Suburb", 0));
            Add(new Variable("User Group Postal State", 0));
            Add(new Variable("User Group Postal Postcode", 0));
            Add(new Variable("User Group Postal Country", 0));
            // Date and time entries in UTC, system and plain forms, followed by run, row and state
            // entries.
            Add(new Variable("UTC Date", 0));
            Add(new Variable("UTC Time", 0));
            Add(new Variable("System Date", 0));
            Add(new Variable("System Time", 0));
            Add(new Variable("Date", 0));
            Add(new Variable("Time", 0));
            Add(new Variable("Run ID", 0));
            Add(new Variable("Row Number", 0));
            Add(new Variable("Row Count", 0));
            Add(new Variable("State Name", 0));
            // The key is the whole label, including the spaces, parentheses and slash.
            Add(new Variable("Connected (True / False)", 0));
        }
    }
}
