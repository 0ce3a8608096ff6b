using System.Collections.Generic;

namespace Talrarix.Model.Apis
{
    /// <summary>
    /// A table of data returned to a client, column by column.
    /// </summary>
    public class DataResult
    {
        public string TableName { get; set; }
        public List<DataColumn> Columns { get; set; }
    }
}
