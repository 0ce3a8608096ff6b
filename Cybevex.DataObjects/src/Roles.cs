/*
 * Loads a list of roles from the same admin-level procedure Role uses, keeping each Role in a
 * Visual Basic Collection keyed by the string form of its ID. Load records the business unit,
 * lookup kind and guid in fields, and DbUtilities runs the procedure with the parameters
 * SetParameters builds from them. LoadData then walks the shared reader, handing each row to a new
 * Role's LoadData. Loading appends without clearing, so Clear must come first to reload.
 */
using System;
using System.Collections;
using System.Data;
using System.Data.SqlClient;
using Microsoft.VisualBasic;

namespace Cybevex.DataObjects
{
    public class Roles : DataMemberBase, IEnumerable
    {
        #region Members


        /// <summary>
        /// In a Microsoft.VisualBasic.Collection, integer positions start at 1 and string keys must
        /// be unique.
        /// </summary>
        private Collection m_List = new Collection();

        private IDTypeEnum m_LoadIDType;

        private Guid m_LoadGuid;
        private Guid m_BusinessUnitGuid;

        public int Count
        {
            get { return m_List.Count; }
        }

        public void Clear()
        {
            m_List = new Collection();
        }

        /// <summary>
        /// A string key looks a role up by its ID text and an int by 1-based position. Any other
        /// key type, even a long, throws ArgumentException.
        /// </summary>
        public Role this[object Key]
        {
            get
            {
                if (Key is string)
                {
                    return (Role)m_List[(string)Key];
                }
                else if (Key is int)
                {
                    return (Role)m_List[(int)Key];
                }
                else
                {
                    throw new ArgumentException();
                }
            }
        }
        #endregion

        #region Initialization/Destruction

        public Roles(string ConnString = "", string DbType = "")
        {
        }

        #endregion

        #region Overrides

        /// <summary>
        /// Expects the reader to be on its first row already, or EndOfRecords to be true. Each pass
        /// copies the current row into a new Role and then advances, so three rows give three
        /// Roles. A duplicate ID makes Add throw, which stops the loop and returns false with the
        /// earlier roles kept.
        /// </summary>
        protected internal override bool LoadData(SqlDataReader DataReader, ref bool EndOfRecords)
        {
            try
            {
                while (!EndOfRecords)
                {
                    Role Member = new Role("", "");

                    if (Member.LoadData(DataReader, ref EndOfRecords))
                    {
                        Add(Member);
                    }

                    EndOfRecords = !DataReader.Read();
                }

                return true;
            }
            catch
            {
            }

            return false;
        }

        protected internal override void SetParameters(SqlParameterCollection Parameters, SPType Index)
        {
            if (Index == SPType.spSelect)
            {
                // typeUserID sends the guid as UserGuid with an empty RoleGuid, while any other
                // kind sends it as RoleGuid. Guid.Empty values go as DBNull, so a plain Load sends
                // neither a role nor a user.
                switch (m_LoadIDType)
                {
                    case IDTypeEnum.typeUserID:
                        Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("RoleGuid"),
                            DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), ParameterDirection.Input, -1,
                            Guid.Empty));
                        Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("BusinessUnitGuid"),
                            DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), ParameterDirection.Input, -1,
                            m_BusinessUnitGuid));
                        Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("UserGuid"),
                            DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), ParameterDirection.Input, -1,
                            m_LoadGuid));
                        break;
                    default:
                        Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("RoleGuid"),
                            DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), ParameterDirection.Input, -1,
                            m_LoadGuid));
                        Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("BusinessUnitGuid"),
                            DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), ParameterDirection.Input, -1,
                            m_BusinessUnitGuid));
                        Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("UserGuid"),
                            DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), ParameterDirection.Input, -1,
                            Guid.Empty));
                        break;
                }
            }

            Parameters.Add(DbPlatform.CreateErrorCodeParameter());
        }

        protected internal override string SPName(SPType Index)
        {
            // Every operation maps to the admin-level list; the Load methods use only select.
            return DbPlatform.GetProcedureName(DbPlatform.ProcedureEnum.procAdminLevelList);
        }

        #endregion

        #region Collection Methods

        /// <summary>
        /// Example: a Role with ID 7 is keyed "7", and the return value is the new count. A second
        /// role with ID 7 makes the Collection throw ArgumentException.
        /// </summary>
        public int Add(Role Member)
        {
            m_List.Add(Member, Member.ID.ToString());

            return m_List.Count;
        }

        /// <summary>
        /// Marked obsolete as an error, so any call to it fails to compile.
        /// </summary>
        [Obsolete("", true)]
        public void Remove(ref object Key)
        {
            if (Key is string)
            {
                m_List.Remove((string) Key);
            }
            else
            {
                if (Key is int)
                {
                    m_List.Remove((int) Key);
                }
            }

            throw new ArgumentException();
        }

        [Obsolete("", true)]
        public bool Contains(string KeyValue)
        {
            return m_List.Contains(KeyValue);
        }

        /// <summary>
        /// Loads every role for the business unit with no role or user guid. A null reader from a
        /// failed execution makes the HasRows access throw, and unlike Role.Load this method does
        /// not catch it.
        /// </summary>
        public void Load(Guid businessUnitGuid, string SearchString = "", bool LoadWindowsGroups = false)
        {
            m_LoadIDType = IDTypeEnum.typeNone;

            m_BusinessUnitGuid = businessUnitGuid;

            m_LoadGuid = Guid.Empty;

            using (SqlDataReader DataReader = DbUtilities.ExecuteRecordsetProcedure(this, SPType.spSelect))
            {
                bool EndOfRecords = !(DataReader.HasRows && DataReader.Read());
                LoadData(DataReader, ref EndOfRecords);
            }
        }

        /// <summary>
        /// LoadIDType decides whether ID is sent as the user guid or the role guid, as
        /// SetParameters shows.
        /// </summary>
        public void Load(Guid businessUnitGuid, IDTypeEnum LoadIDType, Guid ID, string SearchString = "", bool LoadWindowsGroups = false)
        {
            m_LoadIDType = LoadIDType;

            m_BusinessUnitGuid = businessUnitGuid;

            m_LoadGuid = ID;

            using (SqlDataReader DataReader = DbUtilities.ExecuteRecordsetProcedure(this, SPType.spSelect))
            {
                bool EndOfRecords = !(DataReader.HasRows && DataReader.Read());
                LoadData(DataReader, ref EndOfRecords);
            }
        }
        public IEnumerator GetEnumerator()
        {
            return m_List.GetEnumerator();
        }

        /// <summary>
        /// True as soon as one loaded role is an admin; an empty list gives false.
        /// </summary>
        public bool IsAdmin
        {
            get
            {
                foreach (Role role in this)
                {
                    if (role.IsAdmin) { return true; }
                }
                return false;
            }
        }
        #endregion
    }
}
