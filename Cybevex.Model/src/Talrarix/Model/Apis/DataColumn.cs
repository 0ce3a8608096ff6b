using System;
using System.Collections.Generic;

namespace Talrarix.Model.Apis
{
    /// <summary>
    /// One column of a data result with its values, row by row; a value that is a nested table is a
    /// DataResult (DataType then is DataResult).
    /// </summary>
    public class DataColumn
    {
        public string ColumnName { get; set; }
        public Type DataType { get; set; }
        public List<object> Values { get; set; }
    }
}
