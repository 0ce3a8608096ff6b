/*
 * Defines what a database-backed object must supply so DbUtilities can run its stored procedures:
 * a procedure name per operation, the parameters to add, and how reader rows fill its fields.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace Cybevex.DataObjects
{
    [Serializable()]
    public abstract class DataMemberBase
    {
        public enum IDTypeEnum
        {
            typeNone = 0, typeUserID, typeTemplateID
        }

        [Serializable()]
        public struct FieldType
        {
            public string Name;
            public SqlDbType Type;
            public int Size;
            public object Value;
        }

        public enum SPType
        {
            spInsert = 0, spDelete, spSelect, spSubscribe, spUpdate
        }

        protected internal abstract string SPName(SPType Index);
        protected internal abstract void SetParameters(SqlParameterCollection Parameters, SPType Index);
        /// <summary>
        /// EndOfRecords is passed by ref so a list implementation can advance the reader and report
        /// when the rows run out.
        /// </summary>
        protected internal abstract bool LoadData(SqlDataReader DataReader, ref bool EndOfRecords);

        protected DataMemberBase()
        {
        }
    }
}
