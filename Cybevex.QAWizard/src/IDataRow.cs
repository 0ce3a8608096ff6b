using System;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Data row interface
    /// </summary>
    public interface IDataRow
    {
        /// <summary>Gets/sets the data value by column name.</summary>
        object this[string key] { get; set; }
        /// <summary>Gets/sets the data value by column index.</summary>
        object this[int index] { get; set; }
        /// <summary>Gets this row's index.</summary>
        int Index { get; }
        /// <summary>Gets this row's data results.</summary>
        IDataResult DataResults { get; set; }
    }
}
