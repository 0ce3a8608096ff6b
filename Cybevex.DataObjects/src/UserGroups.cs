/*
 * Keeps a keyed list of UserGroup objects loaded by one of three procedures: the groups of a user,
 * the groups of a template, or the group list for a business unit. Load records the mode, the ID
 * and the business unit Guid in fields. SPName and SetParameters then switch on the same mode, so
 * the chosen procedure and its arguments stay matched. LoadData walks the reader, lets a new
 * UserGroup read each row, and adds the accepted ones keyed by their ID string. The class can be
 * enumerated and supports lookup by key, by position or by group Guid.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.SqlClient;
using Microsoft.VisualBasic;

namespace Cybevex.DataObjects
{
    [Serializable()]
    public class UserGroups : DataMemberBase, IEnumerable
    {

        //Private members
        private Collection m_List = new Collection();
        /// <summary>
        /// These three fields are set by Load and read by SPName and SetParameters during the
        /// select, so they must be set before the query runs.
        /// </summary>
        private IDTypeEnum m_LoadIDType;
        private int m_LoadID;
        private Guid m_BusinessUnitGuid;

        #region "Public Methods"
        public UserGroups(string ConnString = "", string DbType = "")
        {

        }

        /// <summary>
        /// If the first row's user_id converts to an int, that value fixes the user and rows are
        /// consumed only while user_id still matches. For example, user_id values 5, 5, 7 load the
        /// first two rows and stop on the third, leaving EndOfRecords false. A missing or
        /// unconvertible user_id in the first row sets -1, and then every row is read.
        /// </summary>
        protected override internal bool LoadData(SqlDataReader DataReader, ref bool EndOfRecords)
        {
            UserGroup Member;
            int UserID = 0;

            try
            {
                if (!EndOfRecords)
                {
                    try
                    {
                        UserID = Convert.ToInt32(DataReader["user_id"]);
                    }
                    catch
                    {
                        //Catch condition for cases where the user group is inherited rather than direct.
                        UserID = -1;
                    }
                }

                while (!EndOfRecords)
                {
                    if (UserID > -1)
                    {
                        // This conversion sits outside the inner try. A later row whose user_id
                        // cannot be converted ends the method through the outer catch, which
                        // returns false.
                        if (Convert.ToInt32(DataReader["user_id"]) == UserID)
                        {
                            Member = new UserGroup("", "");
                            // UserGroup.LoadData rejects rows whose ID is not above zero; such
                            // rows are skipped, but the reader still advances on the next line.
                            if (Member.LoadData(DataReader, ref EndOfRecords)) Add(Member);

                            EndOfRecords = !DataReader.Read();
                        }
                        else
                        {
                            break;
                        }
                    }
                    else
                    {
                        Member = new UserGroup("", "");
                        if (Member.LoadData(DataReader, ref EndOfRecords)) Add(Member);

                        EndOfRecords = !DataReader.Read();
                    }
                }

                // Returns true even when no group was added. When false is returned, groups added
                // before the exception remain in the list.
                return true;


            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// In typeUserID mode, m_LoadID is sent as UserID and the other five filters get neutral
        /// values (empty Guids, an empty name, zeros). In typeTemplateID mode, only TemplateID is
        /// sent. Every other mode sends UserGroupID 0 with m_BusinessUnitGuid. The error-code
        /// parameter is always added last.
        /// </summary>
        protected override internal void SetParameters(SqlParameterCollection Parameters, DataMemberBase.SPType Index)
        {
            if (Index == DataMemberBase.SPType.spSelect)
            {
                switch (m_LoadIDType)
                {
                    case DataMemberBase.IDTypeEnum.typeUserID:
                        Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("UserID"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), System.Data.ParameterDirection.Input, -1, m_LoadID));
                        Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("BusinessUnitGuid"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), System.Data.ParameterDirection.Input, -1, Guid.Empty));
                        Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("Username"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtVarWchar), System.Data.ParameterDirection.Input, 256, ""));
                        Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("UserGroupID"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), System.Data.ParameterDirection.Input, -1, 0));
                        Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("UserGuid"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), System.Data.ParameterDirection.Input, -1, new Guid()));
                        Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("ShowActive"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), System.Data.ParameterDirection.Input, -1, 0));
                        break;
                    case DataMemberBase.IDTypeEnum.typeTemplateID:
                        Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("TemplateID"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), System.Data.ParameterDirection.Input, -1, m_LoadID));
                        break;
                    default:
                        Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("UserGroupID"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), System.Data.ParameterDirection.Input, -1, 0));
                        Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("BusinessUnitGuid"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), System.Data.ParameterDirection.Input, -1, m_BusinessUnitGuid));
                        break;
                }
            }

            Parameters.Add(DbPlatform.CreateErrorCodeParameter());
        }
        /// <summary>
        /// Mirrors the switch in SetParameters, so each mode gets the procedure that matches its
        /// parameters.
        /// </summary>
        protected override internal string SPName(DataMemberBase.SPType Index)
        {
            if (Index == DataMemberBase.SPType.spSelect)
            {
                switch (m_LoadIDType)
                {
                    case DataMemberBase.IDTypeEnum.typeUserID:
                        return DbPlatform.GetProcedureName(DbPlatform.ProcedureEnum.procUserGroupByUser);
                    case DataMemberBase.IDTypeEnum.typeTemplateID:
                        return DbPlatform.GetProcedureName(DbPlatform.ProcedureEnum.procTemplateUserGroups);
                    default:
                        return DbPlatform.GetProcedureName(DbPlatform.ProcedureEnum.procUserGroupList);
                }
            }

            return null;
        }
        /// <summary>
        /// Keys each group by its ID as a string. Microsoft.VisualBasic.Collection throws on a
        /// duplicate key, so two groups with the same ID cannot both be added. Returns the count
        /// after adding.
        /// </summary>
        public int Add(UserGroup Member)
        {
            m_List.Add(Member, Member.ID.ToString());
            return m_List.Count;
        }
        public int Count
        {
            get { return m_List.Count; }
        }
        /// <summary>
        /// Replaces the collection rather than emptying it, so enumerators taken earlier still walk
        /// the old list.
        /// </summary>
        public void Clear()
        {
            m_List = new Collection();
        }

        /// <summary>
        /// A string key looks up by ID text, so this["12"] returns the group with ID 12. An int is
        /// a position in the VB Collection, which starts at 1. A missing key, a position out of
        /// range, or any other key type returns null instead of throwing.
        /// </summary>
        public UserGroup this[object Key]
        {
            get
            {
                try
                {
                    if (Key is string)
                        return (UserGroup)m_List[(string)Key];
                    else if (Key is int)
                        return (UserGroup)m_List[(int)Key];
                    else
                        throw new ArgumentException();
                }
                catch
                {
                    return null;
                }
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

        #endregion

        #region Methods to load data
        /// <summary>
        /// With typeNone the ID argument is ignored and m_LoadID becomes 0. The list is not cleared
        /// first, so a repeated load adds to the existing entries. Any group ID already present
        /// makes Add throw inside LoadData, which then returns false.
        /// </summary>
        public void Load(Guid businessUnitGuid, IDTypeEnum LoadIDType = IDTypeEnum.typeNone, int ID = 0)
        {
            m_LoadIDType = LoadIDType;
            m_BusinessUnitGuid = businessUnitGuid;

            if (LoadIDType == IDTypeEnum.typeNone)
            {
                m_LoadID = 0;
            }
            else
            {
                m_LoadID = ID;
            }

            using (SqlDataReader DataReader = DbUtilities.ExecuteRecordsetProcedure(this, DataMemberBase.SPType.spSelect))
            {
                var EndOfRecords = DataReader.HasRows ? !DataReader.Read() : true;
                LoadData(DataReader, ref EndOfRecords);
            }
        }

        #endregion

        public IEnumerator GetEnumerator()
        {
            return m_List.GetEnumerator();
        }

        /// <summary>
        /// The key is a group's ID as a string, matching the key Add uses.
        /// </summary>
        public bool Contains(string key)
        {
            return m_List.Contains(key);
        }

        /// <summary>
        /// Checks the groups one by one. Reading GroupGuid assigns a fresh Guid to any group that
        /// still holds Guid.Empty, so Contains(Guid.Empty) finds none of them.
        /// </summary>
        public bool Contains(Guid groupGuid)
        {
            foreach (UserGroup group in m_List)
            {
                if (group.GroupGuid == groupGuid)
                {
                    return true;
                }
            }
            return false;
        }
    }
}
