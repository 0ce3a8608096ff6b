/*
 * Maps one user-to-role link, a pair of Guids, onto stored procedures through the DataMemberBase
 * pattern. The constructor registers each field under its result-set column name, SPName and
 * SetParameters choose the procedure and its inputs for each command type, and LoadData copies the
 * current reader row into the field array. Load sets both Guids, runs the select and fills the
 * object from the first row; Update saves the pair through the insert command and Delete removes
 * it. Both Update and Delete send whatever UserGuid and RoleGuid hold when SetParameters builds
 * the parameters.
 */
using System;
using System.Data.SqlClient;

namespace Cybevex.DataObjects
{
    [Serializable()]
    public class UserRole : DataMemberBase
    {

        #region "Field additions"
        /// <summary>
        /// Every command type that adds inputs sends this value, so it must be set before Load,
        /// Update or Delete.
        /// </summary>
        public Guid UserGuid
        {
            get { return DbUtilities.GetFieldValueGuid(m_FieldArray[(int)FieldEnums.fldUserGuid]); }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[(int)FieldEnums.fldUserGuid], value); }
        }
        /// <summary>
        /// The select does not send this value, so after Load it holds the role from the first
        /// returned row, or the Guid passed to Load if the row has no RoleGuid column.
        /// </summary>
        public Guid RoleGuid
        {
            get { return DbUtilities.GetFieldValueGuid(m_FieldArray[(int)FieldEnums.fldRoleGuid]); }
            set { DbUtilities.SetFieldValue(ref m_FieldArray[(int)FieldEnums.fldRoleGuid], value); }
        }
        #endregion

        #region "Private Fields"
        /// <summary>
        /// Must equal the number of FieldEnums members (2), because LoadData walks the whole array.
        /// </summary>
        private const int FIELD_COUNT = 2;
        private DataMemberBase.FieldType[] m_FieldArray = new DataMemberBase.FieldType[FIELD_COUNT];

        #endregion

        #region "Fields enum"
        /// <summary>
        /// The members take the implicit values 0 and 1, which are the array slots the properties
        /// and the constructor use.
        /// </summary>
        private enum FieldEnums
        {
            fldUserGuid,
            fldRoleGuid
        }
        #endregion

        #region "Public Methods"
        public UserRole(string ConnString = "", string DbType = "")
        {
            // These names are the columns LoadData reads, so they must match the select
            // procedure's output.
            m_FieldArray[(int)FieldEnums.fldUserGuid] = DbUtilities.InstantiateField("UserGuid", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), 0, Guid.Empty);
            m_FieldArray[(int)FieldEnums.fldRoleGuid] = DbUtilities.InstantiateField("RoleGuid", DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), 0, Guid.Empty);
        }

        /// <summary>
        /// Always reports success, even when neither column is present. Missing columns leave
        /// Guid.Empty in place.
        /// </summary>
        protected override internal bool LoadData(SqlDataReader DataReader, ref bool EndOfRecords)
        {
            try
            {
                for (int intPos = 0; intPos < m_FieldArray.Length; intPos++)
                {
                    try
                    {
                        // A missing column leaves the field as it was, so after Load it keeps the
                        // Guid that Load passed in rather than reverting to Guid.Empty.
                        DbUtilities.SetFieldValue(ref m_FieldArray[intPos], DataReader[m_FieldArray[intPos].Name]);
                    }
                    catch
                    {
                        //'This should fail sometimes
                    }
                }

                return true;

            }
            catch
            {
                return false;
            }
        }

        protected override internal void SetParameters(SqlParameterCollection Parameters, DataMemberBase.SPType Index)
        {
            // Any other command type adds no inputs and gets only the error-code parameter.
            switch (Index)
            {
                case DataMemberBase.SPType.spSelect:
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("UserGuid"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), System.Data.ParameterDirection.Input, -1, UserGuid));
                    break;
                case DataMemberBase.SPType.spDelete:
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("UserGuid"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), System.Data.ParameterDirection.Input, -1, UserGuid));
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("RoleGuid"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), System.Data.ParameterDirection.Input, -1, RoleGuid));
                    break;
                // Insert and update send the same parameters to the same procedure, so one
                // procedure handles both saves.
                case DataMemberBase.SPType.spInsert:
                case DataMemberBase.SPType.spUpdate:
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("UserGuid"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), System.Data.ParameterDirection.Input, -1, UserGuid));
                    Parameters.Add(DbUtilities.CreateParameter(DbPlatform.GetParameterName("RoleGuid"), DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtGuid), System.Data.ParameterDirection.Input, -1, RoleGuid));
                    break;
            }
            // The error-code parameter is added last for every command type.
            Parameters.Add(DbPlatform.CreateErrorCodeParameter());
        }

        protected override internal string SPName(DataMemberBase.SPType Index)
        {
            switch (Index)
            {
                case DataMemberBase.SPType.spSelect:
                    return DbPlatform.GetProcedureName(DbPlatform.ProcedureEnum.procUserRoleList);
                case DataMemberBase.SPType.spDelete:
                    return DbPlatform.GetProcedureName(DbPlatform.ProcedureEnum.procRemoveUserRole);
                case DataMemberBase.SPType.spInsert:
                case DataMemberBase.SPType.spUpdate:
                    return DbPlatform.GetProcedureName(DbPlatform.ProcedureEnum.procUpdateUserRole);
                // A command type without a procedure gives null.
                default:
                    return null;
            }
        }

        /// <summary>
        /// Both Guids are set before the select runs, but the select passes only UserGuid. The row
        /// loaded is the first one the procedure returns for that user.
        /// </summary>
        public bool Load(Guid UserGuid, Guid RoleGuid)
        {

            bool bReturn = false;

            try
            {
                this.UserGuid = UserGuid;
                this.RoleGuid = RoleGuid;

                using (SqlDataReader DataReader = DbUtilities.ExecuteRecordsetProcedure(this, DataMemberBase.SPType.spSelect))
                {
                    // The first row is read here because LoadData reads only the current row. With
                    // no rows, EndOfRecords is true and Load returns false without calling
                    // LoadData.
                    var EndOfRecords = DataReader.HasRows ? !DataReader.Read() : true;
                    bReturn = !EndOfRecords && LoadData(DataReader, ref EndOfRecords);
                }

            }
            catch
            {
                // A database or reader error is reported as false rather than thrown.
                bReturn = false;
            }

            return bReturn;
        }

        /// <summary>
        /// Always runs the insert command. The transaction result is collected and then discarded.
        /// </summary>
        public void Update()
        {
            int transactionResult = 0;
            // The insert command is used for every save, and SPName maps it to the same procedure
            // as update.
            DbUtilities.ExecuteUpdateProcedure(this, DataMemberBase.SPType.spInsert, ref transactionResult);
        }

        public void Delete()
        {
            // With an empty RoleGuid, Delete does nothing and does not call the database.
            if (RoleGuid != Guid.Empty)
            {
                // The delete sends both Guids, so only the link for this exact user and role pair
                // is targeted.
                DbUtilities.ExecuteUpdateProcedure(this, DataMemberBase.SPType.spDelete);
            }
        }
        #endregion
    }
}
