using System.Collections.Generic;
using Cybevex.Model;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// The result of a Data parser or data query.
    /// </summary>
    public interface IDataResult : IEnumerable<IDataRow>
    {
        /// <summary>
        /// Gets an item at the specified index. 
        /// </summary>
        /// <param name="index">The index to look up.</param>
        IDataRow this[int index] { get; }
        /// <summary>
        /// Column definitions; the indexes here are the ones used by RemoveColumn and by IDataRow's
        /// index accessor.
        /// </summary>
        IList<IDataColumn> Columns { get; }
        /// <summary>
        /// The same rows that enumerating the result yields.
        /// </summary>
        IEnumerable<IDataRow> Rows { get; }
        int Count { get; }
        /// <summary>
        /// Returns a separate result that can be changed without touching this one.
        /// </summary>
        IDataResult Copy();
        void RemoveColumn(int index);
        void AddColumn(string name);
        /// <summary>
        /// Arranges the columns to follow the order of the given display fields.
        /// </summary>
        void ReorderColumns(List<DisplayField> displayFields);
    }
}
