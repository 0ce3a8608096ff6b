/*
 * Translates the library's generic enumerations into SQL Server specifics for the command builders
 * in DbUtilities, Role and Roles. Parameter names gain an @ prefix, generic data types become
 * SqlDbType values, and procedure members become stored procedure names. Every lookup is a switch,
 * so the numeric enum values matter to nothing here.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace Cybevex.DataObjects
{
    static class DbPlatform
    {
        public enum GenericDataTypeEnum
        {
            dtInt = 0, dtDateTime, dtVarWchar, dtGuid
        }
        public enum ProcedureEnum
        {
            procAdminLevelList = 0, procUserGroupList, procUpdateUser, procSubscribeUserGroup, procUserGroupByUser,
            procUnsubscribeUserGroup, procTemplateUserGroups, procUserRoleList, procRemoveUserRole, procUpdateUserRole
        }


        public static string GetParameterName(string ParamName)
        {
            return "@" + ParamName;
        }

        /// <summary>
        /// dtVarWchar maps to NVarChar, the string type that the DbUtilities getters and
        /// SetFieldValue truncate and convert. A value outside the four members throws.
        /// </summary>
        public static SqlDbType GetDataType(GenericDataTypeEnum GenericType)
        {
            switch(GenericType)
            {
                case GenericDataTypeEnum.dtInt:
                    return SqlDbType.Int;
                case GenericDataTypeEnum.dtDateTime:
                    return SqlDbType.DateTime;
                case GenericDataTypeEnum.dtVarWchar:
                    return SqlDbType.NVarChar;
                case GenericDataTypeEnum.dtGuid:
                    return SqlDbType.UniqueIdentifier;
            }

            throw new ArgumentOutOfRangeException("GenericType");
        }

        public static SqlParameter CreateErrorCodeParameter()
        {
            return new SqlParameter
            {
                ParameterName = DbPlatform.GetParameterName("ErrorCode"),
                Direction = ParameterDirection.Output,
                SqlDbType = DbPlatform.GetDataType(DbPlatform.GenericDataTypeEnum.dtInt)
            };
        }

        public static string GetProcedureName(ProcedureEnum Procedure)
        {
            switch(Procedure)
            {
                case ProcedureEnum.procAdminLevelList:
                    return "spUsers_AdminLevelList";
                case ProcedureEnum.procUserGroupList:
                    return "spUsers_UserGroupList";
                case ProcedureEnum.procUpdateUser:
                    return "spUsers_UpdateUser";
                case ProcedureEnum.procSubscribeUserGroup:
                    return "spUsers_SubscribeUserGroup";
                case ProcedureEnum.procUserGroupByUser:
                    return "spUsers_UserGroupByUser";
                case ProcedureEnum.procUnsubscribeUserGroup:
                    return "spUsers_UnsubscribeUserGroup";
                case ProcedureEnum.procTemplateUserGroups:
                    return "spTemplate_TemplateUserGroups";
                case ProcedureEnum.procUserRoleList:
                    return "spUser_UserRoleList";
                case ProcedureEnum.procRemoveUserRole:
                    return "spUser_RemoveUserRole";
                case ProcedureEnum.procUpdateUserRole:
                    return "spUser_UpdateUserRole";
            }

            // Unmapped members yield an empty string rather than an exception, unlike GetDataType.
            return "";
        }
    }
}
