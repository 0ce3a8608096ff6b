using System;
using System.Collections.Generic;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Data source interface
    /// </summary>
    public interface IDataSource
    {
        /// <summary>
        /// Always get the latest data rather than caching results. 
        /// </summary>
        /// <remarks>
        /// This setting is used if the DataRow may be updated and 
        /// we don't want to have cached results.
        /// </remarks>
        bool RequiresRefresh { get; set; }

        /// <summary>
        /// The datasource question this source belongs to.
        /// </summary>
        DatasourceQuestion Question { get; set; }

        object ColumnValue(string columnName);

        /// <summary>
        /// Reads a column value in the context of the given repeat row, so each repeated instance
        /// can resolve its own row.
        /// </summary>
        object ColumnValue(RepeatRow callingRepeatRow, string columnName);

        object ColumnValue(int columnIndex);

        object ColumnValue(RepeatRow callingRepeatRow, int columnIndex);

        /// <summary>
        /// get the row Index based on the column value
        /// </summary>
        int GetIndexByKeyValue(string value, string key, bool caseSensitive, bool determineDefault, Answer answer = null);

        /// <summary>
        /// Looks a row up by its display field rather than its key column.
        /// </summary>
        int GetIndexByDisplayField(string value, bool determineDefault);

        void SetIndexByValue(string value);

        /// <summary>
        /// Selects several rows at once, one for each value given.
        /// </summary>
        void SetIndicesByValue(List<string> values);

        void SetIndexByDisplayField(string value);

        /// <summary>
        /// Fetch Data from the database
        /// </summary>
        IDataResult GetData(bool onlySelectedValues);

		/// <summary>
		/// Number of rows, optionally counting only the selected ones.
		/// </summary>
		int RowCount(bool onlySelectedValues);

        /// <summary>
        /// Drops cached data and flags that the next load may differ.
        /// </summary>
        void ClearCacheAndExpectChange();

        void RefreshStaticData();

        /// <summary>
        /// DataReaderOpen, DataReaderMoveNext and DataReaderClose make up a forward-only read; open
        /// before moving and close when finished.
        /// </summary>
        void DataReaderClose();

        void DataReaderOpen();

        bool DataReaderMoveNext();

        /// <summary>
        /// Checks whether the given data matches this source's column layout.
        /// </summary>
        bool SchemaMatches(string data);

        bool DataLoaded();

        /// <summary>
        /// Loads rows from CSV data stored in an answer file, not from the live source.
        /// </summary>
        void SetDataFromAnswerFile(string csvData);

        /// <summary>
        /// Determines if the IDataSource contains cached data.
        /// </summary>
        bool HasCache();

        bool IsDataReaderOpen();

        /// <summary>
        /// Returns a copy, for example for a cloned repeat instance.
        /// </summary>
        IDataSource Clone();

        /// <summary>
        /// Set when the caller expects the next data load to differ from the cache.
        /// </summary>
        bool DataDiffExpected { get; set; }

        int GetIndexByValue(string value);

        /// <summary>
        /// When set, data comes only from the cache.
        /// </summary>
        bool CacheOnly { get; set; }
    }
}
