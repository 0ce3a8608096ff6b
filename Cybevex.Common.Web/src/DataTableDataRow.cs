/*
 * Adapts a DataRow to IDataRow, passing indexer reads and writes straight to the row and holding
 * the IDataResult it was produced by.
 */
using System;
using System.Data;
using Cybevex.QAWizard;

namespace Cybevex.Common.Web
{
	[Serializable()]
	public class DataTableDataRow : IDataRow
	{
		private DataRow m_DataRow;
		private IDataResult m_Parent;

		public DataTableDataRow(DataRow row)
		{
			m_DataRow = row;
		}

		public object this[string key]
		{
			get { return m_DataRow[key]; }
			set { m_DataRow[key] = value; }
		}

		public object this[int index]
		{
			get { return m_DataRow[index]; }
			set { m_DataRow[index] = value; }
		}

		public int Index
		{
			// Found by searching the owning table's rows on every call, so it gives the row's
			// current position.
			get { return m_DataRow.Table.Rows.IndexOf(m_DataRow); }
		}

		public IDataResult DataResults
		{
			get { return m_Parent; }
			set { m_Parent = value; }
		}
	}
}
