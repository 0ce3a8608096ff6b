/*
 * Represents one user group record as a fixed array of nine field slots. Each slot is created in
 * the constructor with a column name, a generic database type, a size and a default. Properties
 * read and write those slots through the typed DbUtilities getters and setters. Load stores the
 * requested ID and runs the select through DbUtilities.ExecuteRecordsetProcedure, passing this
 * object and spSelect. SPName and SetParameters answer for spSelect with procUserGroupList and its
 * arguments. LoadData copies the current reader row into the slots by column name, and UserGroups
 * calls it once per row when filling its list.
 */
using System;
using System.Data.SqlClient;

namespace Cybevex.DataObjects
{
    [Serializable()]
    public class UserGroup : DataMemberBase
    {

        #region "Field additions"
        /// <summary>
        /// Load writes ID before querying, so SetParameters sends it as UserGroupID. After a row is
        /// read, LoadData treats a value above zero as a successful load.
        /// </summary>
        public int ID {
            get { return DbUtilities.GetFieldValueInt(m_FieldArray[(int)FieldEnums.fldID]); }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[(int)FieldEnums.fldID], value); }
        }

        public string Name
        {
            get { return DbUtilities.GetFieldValueString(m_FieldArray[(int)FieldEnums.fldName]); }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[(int)FieldEnums.fldName], value); }
        }

        /// <summary>
        /// IsDefault maps to the IsDefaultGroup column. The constructor declares it as an int that
        /// defaults to 0, and it is exposed here as a bool through GetFieldValueBool.
        /// </summary>
        public bool IsDefault
        {
            get { return DbUtilities.GetFieldValueBool(m_FieldArray[(int)FieldEnums.fldDefault]); }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[(int)FieldEnums.fldDefault], value); }
        }

        /// <summary>
        /// Maps to the WinNT_Group column, which is stored as an int and read back as a bool.
        /// </summary>
        public bool IsNTGroup
        {
            get { return DbUtilities.GetFieldValueBool(m_FieldArray[(int)FieldEnums.fldIsNTGroup]); }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[(int)FieldEnums.fldIsNTGroup], value); }
        }
        #endregion

        #region "Private Fields"
        /// <summary>
        /// FIELD_COUNT must equal the number of FieldEnums members (nine, 0 to 8), because each
        /// enum value indexes m_FieldArray directly.
        /// </summary>
        private const int FIELD_COUNT = 9;
        private DataMemberBase.FieldType[] m_FieldArray = new DataMemberBase.FieldType[FIELD_COUNT];
        private IDTypeEnum m_LoadIDType;

        #endregion

        #region "Fields enum"
        /// <summary>
        /// Each value is the position of its slot in m_FieldArray. A new column needs a new member
        /// here, a matching FIELD_COUNT, and an InstantiateField call in the constructor.
        /// </summary>
        private enum FieldEnums
        {
            fldID = 0,
            fldName = 1,
            fldDefault = 2,
            fldIsNTGroup = 3,
            fldBusinessUnitGuid = 4,
            fldGroupGuid = 5,
            fldAutoAssignment = 6,
            fldSystemGroup = 7,
            fldAddressId = 8
        }
        #endregion

        #region "Public Methods"
        /// <summary>
        /// Every slot gets its column name, type, size and default here, before any property is
        /// read. For example, Name is a 100-wide VarWchar that defaults to "", both Guid columns
        /// default to Guid.Empty, and the int and flag columns default to 0.
        /// </summary>
        public UserGroup(string ConnString = "", string DbType = "")
        {
            m_FieldArray[(int)FieldEnums.fldID] = DbUtilities.InstantiateField("User_Group_ID", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), 0, 0);
            m_FieldArray[(int)FieldEnums.fldName] = DbUtilities.InstantiateField("Name", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtVarWchar), 100, "");
            m_FieldArray[(int)FieldEnums.fldDefault] = DbUtilities.InstantiateField("IsDefaultGroup", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), 0, 0);
            m_FieldArray[(int)FieldEnums.fldIsNTGroup] = DbUtilities.InstantiateField("WinNT_Group", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), 0, 0);
            m_FieldArray[(int)FieldEnums.fldBusinessUnitGuid] = DbUtilities.InstantiateField("Business_Unit_Guid", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), 0, Guid.Empty);
            m_FieldArray[(int)FieldEnums.fldGroupGuid] = DbUtilities.InstantiateField("Group_Guid", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), 0, Guid.Empty);
            m_FieldArray[(int)FieldEnums.fldAutoAssignment] = DbUtilities.InstantiateField("AutoAssignment", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), 0, 0);
            m_FieldArray[(int)FieldEnums.fldSystemGroup] = DbUtilities.InstantiateField("SystemGroup", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), 0, 0);
            m_FieldArray[(int)FieldEnums.fldAddressId] = DbUtilities.InstantiateField("Address_Id", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), 0, 0);
        }

        /// <summary>
        /// Looks up each slot's column Name in the current row. A column that is absent from the
        /// result set throws, and the inner catch swallows it, so that slot keeps its earlier
        /// value. EndOfRecords is never changed here, so advancing the reader is the caller's job.
        /// </summary>
        protected override internal bool LoadData(SqlDataReader DataReader, ref bool EndOfRecords)
        {
            try
            {
                for (int intPos = 0; intPos < m_FieldArray.Length; intPos++)
                {
                    try
                    {
                        DbUtilities.SetFieldValue(ref m_FieldArray[intPos], DataReader[m_FieldArray[intPos].Name]);
                    }
                    catch
                    {
                        //'This should fail sometimes
                    }

                }

                // A row whose User_Group_ID is 0, or a result set without that column, leaves ID
                // at 0, and the method returns false.
                return ID > 0;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// For spSelect this sends the current ID and a BusinessUnitGuid of Guid.Empty, not the
        /// BusinessUnitGuid property. Every operation type gets the error-code parameter appended
        /// last.
        /// </summary>
        protected override internal void SetParameters(SqlParameterCollection Parameters, DataMemberBase.SPType Index)
        {
            if (Index == DataMemberBase.SPType.spSelect)
            {
                Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("UserGroupID"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), System.Data.ParameterDirection.Input, -1, ID));
                Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("BusinessUnitGuid"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), System.Data.ParameterDirection.Input, 40, Guid.Empty));
            }
            Parameters.Add(DbPlatform.CreateErrorCodeParameter());
        }

        /// <summary>
        /// Only spSelect has a procedure; every other operation type gets null.
        /// </summary>
        protected override internal string SPName(DataMemberBase.SPType Index)
        {
            if (Index == DataMemberBase.SPType.spSelect)
            {
                return DbPlatform.GetProcedureName(DbPlatform.ProcedureEnum.procUserGroupList);
            }

            return null;
        }

        /// <summary>
        /// Returns true only when the procedure yields at least one row and LoadData accepts the
        /// first row with an ID above zero. Any exception, from the query or the reader, turns into
        /// false.
        /// </summary>
        public bool Load(long ID, IDTypeEnum LoadType = IDTypeEnum.typeNone, bool bLogin = false, bool bSecure = false)
        {
            bool bReturn = false;

            try
            {
                this.ID = (int)ID;
                m_LoadIDType = LoadType;

                using (SqlDataReader DataReader = DbUtilities.ExecuteRecordsetProcedure(this, DataMemberBase.SPType.spSelect))
                {
                    // When HasRows is false, no Read is attempted and the reader is treated as
                    // exhausted. Otherwise Read positions the reader on the first row, which is
                    // the only row this method uses.
                    var EndOfRecords = DataReader.HasRows ? !DataReader.Read() : true;
                    bReturn = !EndOfRecords && LoadData(DataReader, ref EndOfRecords);
                }

            }
            catch
            {
                bReturn = false;
            }

            return bReturn;
        }
        #endregion

        #region Properties

        /// <summary>
        /// Maps to the Business_Unit_Guid column.
        /// </summary>
        public Guid BusinessUnitGuid
        {
            get { return DbUtilities.GetFieldValueGuid(m_FieldArray[(int)FieldEnums.fldBusinessUnitGuid]); }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[(int)FieldEnums.fldBusinessUnitGuid], value); }
        }
        /// <summary>
        /// While the stored value is Guid.Empty, the getter first stores a new Guid, so reading it
        /// changes state. Every later read returns that same Guid until a setter or LoadData
        /// replaces it.
        /// </summary>
        public Guid GroupGuid
        {
            get
            {
                if (DbUtilities.GetFieldValueGuid(m_FieldArray[(int)FieldEnums.fldGroupGuid]) == Guid.Empty)
                {
                    DbUtilities.SetFieldValue(ref m_FieldArray[(int)FieldEnums.fldGroupGuid], Guid.NewGuid());
                }
                return DbUtilities.GetFieldValueGuid(m_FieldArray[(int)FieldEnums.fldGroupGuid]);
            }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[(int)FieldEnums.fldGroupGuid], value); }
        }
        /// <summary>
        /// Maps to the AutoAssignment int column, read as a bool.
        /// </summary>
        public bool AutoAssignment
        {
            get { return DbUtilities.GetFieldValueBool(m_FieldArray[(int)FieldEnums.fldAutoAssignment]); }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[(int)FieldEnums.fldAutoAssignment], value); }
        }
        /// <summary>
        /// Maps to the SystemGroup int column, read as a bool.
        /// </summary>
        public bool IsSystemGroup
        {
            get { return DbUtilities.GetFieldValueBool(m_FieldArray[(int)FieldEnums.fldSystemGroup]); }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[(int)FieldEnums.fldSystemGroup], value); }
        }
        /// <summary>
        /// Maps to the Address_Id int column, which defaults to 0.
        /// </summary>
        public int AddressId
        {
            get { return DbUtilities.GetFieldValueInt(m_FieldArray[(int)FieldEnums.fldAddressId]); }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[(int)FieldEnums.fldAddressId], value); }
        }
        #endregion
    }
}
