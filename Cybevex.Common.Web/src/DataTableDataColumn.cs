/*
 * Adapts one DataTable column to IDataColumn. It keeps the owning table and the column's name, and
 * looks up the live DataColumn by that name on every access, so type and name changes go straight
 * to the table.
 */
using System;
using System.Data;
using Cybevex.Model;
using Cybevex.QAWizard;

namespace Cybevex.Common.Web
{
	[Serializable()]
	internal class DataTableDataColumn : IDataColumn
	{
		private DataTable m_DataTable;
		private string m_ColumnName;
		private string m_DisplayName;

		public DataTableDataColumn(DataColumn column)
		{
			m_DataTable = column.Table;
			m_ColumnName = column.ColumnName;
		}

		public LinkType Link { get; set; }
		public bool OperationsDropdown { get; set; }
		public bool Sortable { get; set; }
		public string Formula { get; set; }

		public Type DataType
		{
			get { return m_DataTable.Columns[m_ColumnName].DataType; }
			set { m_DataTable.Columns[m_ColumnName].DataType = value; }
		}

		public string ColumnName
		{
			get { return m_DataTable.Columns[m_ColumnName].ColumnName; }
			set
			{
				m_DataTable.Columns[m_ColumnName].ColumnName = value;
				// The cached name must follow the rename, or later lookups by m_ColumnName would
				// no longer find the column.
				m_ColumnName = value;
			}
		}

		public string DisplayName
		{
			// With no explicit display name set, the column's current name is shown.
			get { return m_DisplayName ?? m_DataTable.Columns[m_ColumnName].ColumnName; }
			set { m_DisplayName = value; }
		}
	}
}
