/*
 * Wraps a DataTable as an IDataResult, exposing its columns as DataTableDataColumn adapters and
 * its rows as DataTableDataRow adapters linked back to this result. The column list is built
 * lazily on first read and cached. RemoveColumn, AddColumn and ReorderColumns therefore change
 * both that list and the table so that their orders stay in step. Row adapters are created anew on
 * each enumeration or index access.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Cybevex.Model;
using Cybevex.QAWizard;

namespace Cybevex.Common.Web
{
	[Serializable()]
	public class DataTableDataResult : IDataResult
	{
		private DataTable m_DataTable;
		private IList<IDataColumn> m_DataColumns;

		public DataTableDataResult(DataTable dataTable)
		{
			m_DataTable = dataTable;
		}

		public IList<IDataColumn> Columns
		{
			get
			{
				if (m_DataColumns == null)
				{
					var dataColumns = new List<IDataColumn>(m_DataTable.Columns.Count);

					foreach (DataColumn column in m_DataTable.Columns)
					{
						dataColumns.Add(new DataTableDataColumn(column));
					}
					m_DataColumns = dataColumns;
				}
				return m_DataColumns;
			}
		}

		public IEnumerable<IDataRow> Rows
		{
			get
			{
				foreach (DataRow row in m_DataTable.Rows)
				{
					yield return new DataTableDataRow(row) { DataResults = this };
				}
			}
		}

		public DataTable DataTable
		{
			get { return m_DataTable; }
		}

		#region IEnumerable<IDataRow> Members

		IEnumerator<IDataRow> IEnumerable<IDataRow>.GetEnumerator()
		{
			return this.Rows.GetEnumerator();
		}

		#endregion

		#region IEnumerable Members

		IEnumerator IEnumerable.GetEnumerator()
		{
			return this.Rows.GetEnumerator();
		}

		#endregion

		public int Count
		{
			get { return m_DataTable.Rows.Count; }
		}

		public IDataRow this[int index]
		{
			get { return new DataTableDataRow(m_DataTable.Rows[index]) { DataResults = this }; }
		}

		public IDataResult Copy()
		{
			return new DataTableDataResult(m_DataTable.Copy());
		}

		public void RemoveColumn(int index)
		{
			// Reading Columns builds the cache first if needed, so the same index refers to the
			// same column in both collections.
			Columns.RemoveAt(index);
			m_DataTable.Columns.RemoveAt(index);
		}

		public void AddColumn(string name)
		{
			DataColumn col = new DataColumn(name);
			m_DataTable.Columns.Add(col);
			// Before the cache exists nothing needs adding, because the first read of Columns will
			// pick up the new column from the table.
			if (m_DataColumns != null) m_DataColumns.Add(new DataTableDataColumn(col));
		}

		/// <summary>
		/// Moves the columns named in displayFields to the front in that order; names not found are
		/// skipped and the other columns keep their relative order after them. The search starts at
		/// index, so already placed columns are not matched again. Example: columns A,B,C with
		/// fields C,A: C is found at 2 and moved to 0 giving C,A,B, then A is found at 1 and stays,
		/// so the result is C,A,B.
		/// </summary>
		public void ReorderColumns(List<DisplayField> displayFields)
		{
			if (m_DataTable.Columns.Count > 0)
			{
				int index = 0;

				foreach (DisplayField column in displayFields)
				{
					for (int i = index; i < Columns.Count; i++)
					{
						if (column.Name == Columns[i].ColumnName)
						{
							if (i != index)
							{
								IDataColumn old = Columns[i];
								Columns.RemoveAt(i);
								Columns.Insert(index, old);
							}

							m_DataTable.Columns[column.Name].SetOrdinal(index);

							index++;
							break;
						}
					}
				}
			}
		}
	}
}
