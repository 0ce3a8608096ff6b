using System;
using Cybevex.Model;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Dataset column implementation.
    /// </summary>
    /// <remarks>Stores information about the dataset's contents such as the data type, column name etc.</remarks>
    public interface IDataColumn
    {
        /// <summary>
        /// Gets or sets the type of column data.
        /// </summary>
        Type DataType { get; set; }
        /// <summary>
        /// Gets or sets the column name.
        /// </summary>
        string ColumnName { get; set; }
        /// <summary>
        /// Gets or sets the display name of the column.
        /// </summary>
        string DisplayName { get; set; }
        /// <summary>
        /// Whether the column may be sorted on.
        /// </summary>
        bool Sortable { get; set; }
        /// <summary>
        /// Whether an operations dropdown is offered for this column.
        /// </summary>
        bool OperationsDropdown { get; set; }
		/// <summary>
		/// How values in this column are linked.
		/// </summary>
		LinkType Link { get; set; }
		/// <summary>
		/// Formula used to derive the column's values, if any.
		/// </summary>
		string Formula { get; set; }
	}
}
