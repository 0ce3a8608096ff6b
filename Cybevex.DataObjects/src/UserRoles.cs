/*
 * Keeps a keyed list of UserRole objects for one user. Load stores the user's Guid, and the select
 * runs procUserRoleList with that Guid as UserGuid. LoadData adds one UserRole per row, keyed by
 * its RoleGuid. CombineDisplayText is separate from the list: it opens its own connection and
 * calls spUser_UserRoleText directly to build a comma-separated text.
 */
using System;
using System.Collections;
using System.Data.SqlClient;
using Microsoft.VisualBasic;

namespace Cybevex.DataObjects
{
    [Serializable()]
    public class UserRoles : DataMemberBase, IEnumerable
    {

        //Private members
        private Collection m_List = new Collection();
        /// <summary>
        /// Set by Load before the query, and sent by SetParameters as UserGuid.
        /// </summary>
        private Guid m_UserGuid = Guid.Empty;

        #region "Public Methods"
        public UserRoles(string ConnString = "", string DbType = "")
        {

        }

        /// <summary>
        /// Every remaining row becomes a UserRole. Rows that the role's own LoadData rejects are
        /// skipped, and the reader advances after each row. An exception, such as a duplicate
        /// RoleGuid in Add, returns false, and the roles already added stay in the list.
        /// </summary>
        protected override internal bool LoadData(SqlDataReader DataReader, ref bool EndOfRecords)
        {
            try
            {
                while (!EndOfRecords)
                {
                    UserRole Member = new UserRole("", "");
                    if (Member.LoadData(DataReader, ref EndOfRecords)) Add(Member);

                    EndOfRecords = !DataReader.Read();
                }

                return true;

            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// The UserGuid parameter is added only for spSelect. Every operation type gets the
        /// error-code parameter.
        /// </summary>
        protected override internal void SetParameters(SqlParameterCollection Parameters, DataMemberBase.SPType Index)
        {
            if (Index == DataMemberBase.SPType.spSelect)
            {
                Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("UserGuid"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), System.Data.ParameterDirection.Input, -1, m_UserGuid));
            }

            Parameters.Add(DbPlatform.CreateErrorCodeParameter());
        }

        /// <summary>
        /// Returns procUserRoleList for every operation type.
        /// </summary>
        protected override internal string SPName(DataMemberBase.SPType Index)
        {
            return DbPlatform.GetProcedureName(DbPlatform.ProcedureEnum.procUserRoleList);
        }

        /// <summary>
        /// Keys each role by its RoleGuid string; the VB Collection throws if that key is already
        /// present.
        /// </summary>
        public int Add(UserRole Member)
        {
            m_List.Add(Member, Member.RoleGuid.ToString());
            return m_List.Count;
        }
        public int Count
        {
            get { return m_List.Count; }
        }
        public void Clear()
        {
            m_List = new Collection();
        }

        /// <summary>
        /// Unlike UserGroups, failures here propagate. A missing key or an out-of-range position
        /// throws, and any key type other than string or int throws ArgumentException. Int
        /// positions start at 1.
        /// </summary>
        public UserRole this[object Key]
        {
            get
            {
                if (Key is string)
                    return (UserRole)m_List[(string)Key];
                else if (Key is int)
                    return (UserRole)m_List[(int)Key];
                else
                    throw new ArgumentException();
            }
        }
        [Obsolete("", true)]
        public void Remove(ref object Key)
        {

            if (Key is string)
                m_List.Remove((Convert.ToString(Key)));
            else if (Key is int)
                m_List.Remove((Convert.ToInt32(Key)));

            throw new ArgumentException();

        }
        [Obsolete("", true)]
        public bool Contains(string KeyValue)
        {
            return m_List.Contains(KeyValue);
        }

        #endregion

        #region Methods to load data
        /// <summary>
        /// Runs the select with the Guid just stored and adds the rows to whatever the list already
        /// holds.
        /// </summary>
        public void Load(Guid userGuid)
        {
            m_UserGuid = userGuid;
            using (SqlDataReader DataReader = DbUtilities.ExecuteRecordsetProcedure(this, DataMemberBase.SPType.spSelect))
            {
                var EndOfRecords = DataReader.HasRows ? !DataReader.Read() : true;
                LoadData(DataReader, ref EndOfRecords);
            }
        }

        public void Load(Guid userGuid, Guid groupGuid)
        {
            m_UserGuid = userGuid;
            using (SqlDataReader DataReader = DbUtilities.ExecuteRecordsetProcedure(this, DataMemberBase.SPType.spSelect))
            {
                var EndOfRecords = DataReader.HasRows ? !DataReader.Read() : true;
                LoadData(DataReader, ref EndOfRecords);
            }
        }
        #endregion

        public System.Collections.IEnumerator GetEnumerator()
        {
            return m_List.GetEnumerator();
        }

        /// <summary>
        /// Returns string.Empty when the procedure yields no rows. Otherwise the
        /// AdminLevel_Description values are joined with ", ". CloseConnection closes the
        /// connection when the reader is disposed.
        /// </summary>
        public static string CombineDisplayText(Guid userGuid)
        {
            string UserRoles = string.Empty;

            using (var mConn = DbUtilities.RequestConnection())
            {
                using (var mCommand = new SqlCommand("spUser_UserRoleText", mConn))
                {
                    mCommand.CommandType = System.Data.CommandType.StoredProcedure;

                    mCommand.Parameters.AddWithValue("@UserGuid", userGuid);

                    using (var dr = mCommand.ExecuteReader(System.Data.CommandBehavior.CloseConnection))
                    {
                        if (dr.HasRows)
                        {
                            var sb = new System.Text.StringBuilder();
                            while (dr.Read())
                                sb.Append(dr["AdminLevel_Description"]).Append(", ");

                            // Each row appends a trailing ", ", which is cut here. For example,
                            // "Admin" and "Editor" become "Admin, Editor, " and then "Admin,
                            // Editor".
                            if (sb.Length > 0)
                                sb.Length -= 2;
                            UserRoles = sb.ToString();
                        }
                    }
                }
            }

            return UserRoles;
        }
    }
}
