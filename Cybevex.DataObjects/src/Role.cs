/*
 * Holds one role's row as an array of seventeen FieldType slots. Each slot is named after the
 * column LoadData reads it from, and the properties read and write the slots through the
 * DbUtilities field helpers. Load stores the requested guid and has DbUtilities run the select
 * procedure with the parameters SetParameters builds. It then moves the reader to the first row
 * and copies that row into the slots. Roles reuses LoadData to fill one Role per row of a shared
 * reader.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace Cybevex.DataObjects
{
    public class Role : DataMemberBase
    {

        #region Members

        /// <summary>
        /// Each member's position is the index of its slot in m_FieldArray, so the order must agree
        /// with the constructor's assignments and with FIELD_COUNT.
        /// </summary>
        private enum FieldEnums
        {
            fldID = 0, fldDescription, fldRoleGuid, fldBusinessUnitGuid, fldCanDesignProjects, fldCanPublishProjects,
            fldCanManageContent, fldCanManageUsers, fldCanManageGroups, fldCanManageSecurity, fldCanManageDataSources, fldIsInherited, fldCanMaintainLicensing,
            fldCanChangeSettings, fldCanManageConsole, fldCanApproveContent, fldCanManageWorkflowTasks
        }
        /// <summary>
        /// Filled from the AdminLevel_ID column. Roles.Add uses its string form as the collection
        /// key.
        /// </summary>
        public int ID
        {
            get { return DbUtilities.GetFieldValueInt(m_FieldArray[(int)FieldEnums.fldID]); }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[(int)FieldEnums.fldID], value); }
        }
        /// <summary>
        /// Description is an NVarChar slot of size 50, so text longer than 50 characters is cut
        /// both when set and when read.
        /// </summary>
        public string Description
        {
            get { return DbUtilities.GetFieldValueString(m_FieldArray[(int)FieldEnums.fldDescription]); }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[(int)FieldEnums.fldDescription], value); }
        }
        public Guid BusinessUnitGuid
        {
            get { return DbUtilities.GetFieldValueGuid(m_FieldArray[(int)FieldEnums.fldBusinessUnitGuid]); }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[(int)FieldEnums.fldBusinessUnitGuid], value); }
        }
        /// <summary>
        /// Reading this property while the stored guid is empty stores a newly generated guid and
        /// returns it. Two reads of a fresh Role therefore give the same guid, not two different
        /// ones.
        /// </summary>
        public Guid RoleGuid
        {
            get
            {
                if (DbUtilities.GetFieldValueGuid(m_FieldArray[(int)FieldEnums.fldRoleGuid]) == Guid.Empty)
                {
                    DbUtilities.SetFieldValue(ref m_FieldArray[(int)FieldEnums.fldRoleGuid], Guid.NewGuid()
                        );
                }
                return DbUtilities.GetFieldValueGuid(m_FieldArray[(int)FieldEnums.fldRoleGuid]);
            }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[(int)FieldEnums.fldRoleGuid], value); }
        }
        /// <summary>
        /// Each permission flag is an Int slot read through GetFieldValueBool. A value of 0, null
        /// or an unreadable value gives false, while any nonzero int or true gives true.
        /// </summary>
        public bool CanDesignProjects
        {
            get { return DbUtilities.GetFieldValueBool(m_FieldArray[(int)FieldEnums.fldCanDesignProjects]); }
        }
        public bool CanMaintainLicensing
        {
            get { return DbUtilities.GetFieldValueBool(m_FieldArray[(int)FieldEnums.fldCanMaintainLicensing]); }
        }
        public bool CanPublishProjects
        {
            get { return DbUtilities.GetFieldValueBool(m_FieldArray[(int)FieldEnums.fldCanPublishProjects]); }
        }
        public bool CanManageContent
        {
            get { return DbUtilities.GetFieldValueBool(m_FieldArray[(int)FieldEnums.fldCanManageContent]); }
        }
        public bool CanManageUsers
        {
            get { return DbUtilities.GetFieldValueBool(m_FieldArray[(int)FieldEnums.fldCanManageUsers]); }
        }
        public bool CanManageGroups
        {
            get { return DbUtilities.GetFieldValueBool(m_FieldArray[(int)FieldEnums.fldCanManageGroups]); }
        }
        public bool CanManageSecurity
        {
            get { return DbUtilities.GetFieldValueBool(m_FieldArray[(int)FieldEnums.fldCanManageSecurity]); }
        }
        public bool CanManageDataSources
        {
            get { return DbUtilities.GetFieldValueBool(m_FieldArray[(int)FieldEnums.fldCanManageDataSources]); }
        }
        public bool CanChangeSettings
        {
            get { return DbUtilities.GetFieldValueBool(m_FieldArray[(int)FieldEnums.fldCanChangeSettings]); }
        }
        public bool CanManageConsole
        {
            get { return DbUtilities.GetFieldValueBool(m_FieldArray[(int)FieldEnums.fldCanManageConsole]); }
        }
        public bool CanApproveContent
        {
            get { return DbUtilities.GetFieldValueBool(m_FieldArray[(int)FieldEnums.fldCanApproveContent]); }
        }
        public bool CanManageWorkflowTasks
        {
            get { return DbUtilities.GetFieldValueBool(m_FieldArray[(int)FieldEnums.fldCanManageWorkflowTasks]); }
        }
        public bool IsInherited
        {
            get { return DbUtilities.GetFieldValueBool(m_FieldArray[(int)FieldEnums.fldIsInherited]); }
        }

        /// <summary>
        /// True when any of ten flags is set; CanChangeSettings, CanApproveContent and IsInherited
        /// do not count. Example: a role with only CanApproveContent set is not an admin.
        /// </summary>
        public bool IsAdmin
        {
            get
            {
                if (CanDesignProjects || CanManageContent || CanManageDataSources || CanManageGroups || CanManageSecurity || CanManageUsers || CanPublishProjects || CanMaintainLicensing || CanManageConsole || CanManageWorkflowTasks)
                {
                    return true;
                }
                return false;
            }
        }
        #endregion

        private IDTypeEnum m_LoadIDType;

        private const int FIELD_COUNT = 17;
        /// <summary>
        /// Sized by FIELD_COUNT, which equals the seventeen FieldEnums members. A new field needs a
        /// new member, a larger count and a constructor entry.
        /// </summary>
        private FieldType[] m_FieldArray = new FieldType[FIELD_COUNT];

        #region Initialization/Destruction

        /// <summary>
        /// Every slot gets a column name, type, size and starting value. The names must match the
        /// result columns, because LoadData looks each value up by name.
        /// </summary>
        public Role(string ConnString = "", string DbType = "")
        {
            // Sizes are 0 except for the description. A size of 0 means no truncation.
            m_FieldArray[(int)FieldEnums.fldID] = DbUtilities.InstantiateField("AdminLevel_ID", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), 0, 0);
            m_FieldArray[(int)FieldEnums.fldDescription] = DbUtilities.InstantiateField("AdminLevel_Description", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtVarWchar), 50, "");
            // RoleGuid starts as Guid.Empty. SetParameters reads that as no role chosen, and the
            // RoleGuid getter replaces it with a new guid when first read.
            m_FieldArray[(int)FieldEnums.fldRoleGuid] = DbUtilities.InstantiateField("RoleGuid", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), 0, Guid.Empty);
            m_FieldArray[(int)FieldEnums.fldBusinessUnitGuid] = DbUtilities.InstantiateField("Business_Unit_Guid", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), 0, Guid.Empty);
            m_FieldArray[(int)FieldEnums.fldCanDesignProjects] = DbUtilities.InstantiateField("CanDesignProjects", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), 0, 0);
            m_FieldArray[(int)FieldEnums.fldCanPublishProjects] = DbUtilities.InstantiateField("CanPublishProjects", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), 0, 0);
            m_FieldArray[(int)FieldEnums.fldCanManageContent] = DbUtilities.InstantiateField("CanManageContent", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), 0, 0);
            m_FieldArray[(int)FieldEnums.fldCanManageUsers] = DbUtilities.InstantiateField("CanManageUsers", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), 0, 0);
            m_FieldArray[(int)FieldEnums.fldCanManageGroups] = DbUtilities.InstantiateField("CanManageGroups", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), 0, 0);
            m_FieldArray[(int)FieldEnums.fldCanManageSecurity] = DbUtilities.InstantiateField("CanManageSecurity", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), 0, 0);
            m_FieldArray[(int)FieldEnums.fldCanManageDataSources] = DbUtilities.InstantiateField("CanManageDataSources", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), 0, 0);
            m_FieldArray[(int)FieldEnums.fldIsInherited] = DbUtilities.InstantiateField("IsInherited", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), 0, 0);
            m_FieldArray[(int)FieldEnums.fldCanMaintainLicensing] = DbUtilities.InstantiateField("CanMaintainLicensing", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), 0, 0);
            m_FieldArray[(int)FieldEnums.fldCanChangeSettings] = DbUtilities.InstantiateField("CanChangeSettings", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), 0, 0);
            m_FieldArray[(int)FieldEnums.fldCanManageConsole] = DbUtilities.InstantiateField("CanManageConsole", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), 0, 0);
            m_FieldArray[(int)FieldEnums.fldCanApproveContent] = DbUtilities.InstantiateField("CanApproveContent", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), 0, 0);
            m_FieldArray[(int)FieldEnums.fldCanManageWorkflowTasks] = DbUtilities.InstantiateField("CanManageWorkflowTasks", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt), 0, 0);
        }

        #endregion

        #region Overrides

        /// <summary>
        /// Reads only the reader's current row and never advances the reader or changes
        /// EndOfRecords. Each slot is read in its own try, so a missing column or a bad value
        /// leaves that slot at its previous value while the rest still load, and the method reports
        /// true.
        /// </summary>
        protected internal override bool LoadData(SqlDataReader DataReader, ref bool EndOfRecords)
        {
            try
            {
                for (int i = 0; i < m_FieldArray.Length; i++)
                {
                    try
                    {
                        DbUtilities.SetFieldValue(ref m_FieldArray[i], DataReader[m_FieldArray[i].Name]);
                    }
                    catch
                    {
                    }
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
                // The stored value is read directly, so the getter does not replace an empty value
                // before this test is made.
                if (DbUtilities.GetFieldValueGuid(m_FieldArray[(int)FieldEnums.fldRoleGuid]) == Guid.Empty)
                {
                    // No role has been chosen, so RoleGuid is sent as DBNull directly and only
                    // BusinessUnitGuid may carry a value.
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("RoleGuid"),
                        DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), ParameterDirection.Input, -1,
                        DBNull.Value));
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("BusinessUnitGuid"),
                        DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), ParameterDirection.Input, -1,
                        BusinessUnitGuid));
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("UserGUID"),
                        DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), ParameterDirection.Input, -1,
                        Guid.Empty));
                }
                else
                {
                    // The guid is known to be non-empty here, so the getter returns it without
                    // generating a new one.
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("RoleGuid"),
                        DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), ParameterDirection.Input, -1,
                        RoleGuid));
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("BusinessUnitGuid"),
                        DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), ParameterDirection.Input, -1,
                        BusinessUnitGuid));
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("UserGUID"),
                        DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), ParameterDirection.Input, -1,
                        Guid.Empty));
                }
            }

            Parameters.Add(DbPlatform.CreateErrorCodeParameter());
        }

        /// <summary>
        /// Only select maps to a procedure, the admin level list; other operations get null.
        /// </summary>
        protected internal override string SPName(SPType Index)
        {
            if (Index == SPType.spSelect)
            {
                return DbPlatform.GetProcedureName(DbPlatform.ProcedureEnum.procAdminLevelList);
            }

            return null;
        }

        #endregion

        #region

        /// <summary>
        /// Returns true only when the select procedure yields at least one row and LoadData accepts
        /// it. Any exception gives false, including the one raised by a null reader from a failed
        /// execution.
        /// </summary>
        public bool Load(Guid ID, IDTypeEnum IDType = IDTypeEnum.typeNone)
        {
            bool Result;

            try
            {
                // Stored before the procedure runs because SetParameters reads it. Guid.Empty is
                // sent as DBNull, and LoadData then overwrites the slot with the row's RoleGuid
                // column when the row has one.
                RoleGuid = ID;

                m_LoadIDType = IDType;

                using (SqlDataReader DataReader = DbUtilities.ExecuteRecordsetProcedure(this, SPType.spSelect))
                {
                    // Moves onto the first row before LoadData, which only reads the current row.
                    // With no rows, LoadData is not called and Load returns false.
                    bool EndOfRecords = !(DataReader.HasRows && DataReader.Read());

                    // Only the first row is copied; any further rows are left unread when the
                    // reader is disposed.
                    Result = !EndOfRecords && LoadData(DataReader, ref EndOfRecords);
                }
            }
            catch
            {
                Result = false;
            }

            return Result;
        }
        #endregion
    }
}
