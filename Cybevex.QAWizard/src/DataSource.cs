/*
 * Wraps one wizard question's configured data service and data object: it builds filter criteria
 * from the question's filters and user filters, fetches matching rows through DatasourceService,
 * and caches each result under a key derived from those criteria so repeated reads skip the query.
 * Selection state (single index, multiple indices, last cache key, temp value) lives in a
 * PropertyState store keyed by the question, and changing it pushes new values to dependent
 * answers and raises the question's Changed event. Before each fetch, the current values of parent
 * questions are copied into this question's filters. A forward-only data reader mode and a
 * writeback path complete the lifecycle: writeback edits the cached table and a later call sends
 * it to the service. Question and PropertyStateStore must be assigned before most members are
 * used, since those members dereference both.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Cybevex.Datasource;
using Cybevex.Model;
using Cybevex.Controller;
using System.Xml.Serialization;
using System.Data;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Serializable for binary serialization of fields; the XmlIgnore attributes below keep the
    /// wizard and question references out of XML output.
    /// </summary>
    [Serializable()]
    public class DataSource
    {
        /// <summary>
        /// Sentinel stored as the sole entry of SelectedIndices to mean a multiple-selection
        /// question has nothing chosen; IsSelectionMade checks for exactly this one-element list.
        /// </summary>
        public const string NONEVALUE = "None";
        /// <summary>
        /// Marker used both as a DataTable name and as a returned column value. When the criteria
        /// key contains it (compared case-insensitively), StaticData returns an empty table with
        /// this name instead of querying, and ColumnValue hands the marker back in place of a real
        /// value.
        /// </summary>
        public const string SKIPWITHOUTVALUE = "[SkipWithoutValue]";

        /// <summary>
        /// Set by RefreshProvidedData, RefreshStaticData and CommitWriteback; the next StaticData
        /// call clears both caches and resets it. While it is set, assigning SelectedIndex raises
        /// notifications even if the index is unchanged.
        /// </summary>
        private bool m_RequiresRefresh;
        /// <summary>
        /// Datasets related to this object, hashed by the query.
        /// </summary>
        private System.Collections.Specialized.ListDictionary m_Datasets = new System.Collections.Specialized.ListDictionary();
        /// <summary>
        /// Holds at most one table: the selection-filtered result of the last StaticData(true)
        /// call, keyed by criteria key, "@", selected index and the comma-joined selected indices.
        /// Key "CountryEqualsUK", index 2 and indices "0","2" give "CountryEqualsUK@20,2". It is
        /// emptied whenever a new full table is fetched.
        /// </summary>
        private System.Collections.Specialized.ListDictionary m_FilteredDatasets = new System.Collections.Specialized.ListDictionary();

        private Wizard m_Wizard;
        /// <summary>
        /// When non-null, both ColumnValue overloads read the reader's current row instead of the
        /// cached table; it is created through DataReaderOpen and released by DataReaderClose.
        /// </summary>
        private System.Data.IDataReader m_DataReader;
        /// <summary>
        /// Holds all per-question runtime state (selection, temp value, last cache key,
        /// parent-checked flag), always addressed with m_Question as the key. It stays null until
        /// PropertyStateStore is assigned, so the state-backed properties need that assignment
        /// first.
        /// </summary>
        private PropertyState m_State;

        /// <summary>
        /// Datasource name or display text
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// ObjectName for the datasource.
        /// </summary>
        public string DatabaseObject { get; set; }

        /// <summary>
        /// Indicates whether the datasource is being linked to another for generation of a single data set
        /// </summary>
        /// <value></value>
        internal bool MergeSource { get; set; }

        /// <summary>
        /// Can this datasource be written back to?
        /// </summary>
        /// <value></value>
        public bool AllowWriteback { get; set; }

        /// <summary>
        /// Does this datasource require credentials to use?
        /// </summary>
        /// <value></value>
        public bool RequiresCredentials { get; set; }

        /// <summary>
        /// Returns a copy of the DataSource
        /// </summary>
        public DataSource Clone(DatasourceQuestion question)
        {
            // Copies only configuration properties and shares the same Wizard reference; the state
            // store, cached tables and data reader are not carried over, so the clone starts with
            // empty caches and needs PropertyStateStore set before its state-backed members are
            // read.
            return new DataSource
            {
                Name = Name,
                DatabaseObject = DatabaseObject,
                MergeSource = MergeSource,
                AllowWriteback = AllowWriteback,
                Wizard = Wizard,
                RequiresCredentials = RequiresCredentials,
                Question = question
            };
        }

        [XmlIgnore()]
        public Wizard Wizard
        {
            get
            {
                return m_Wizard;
            }
            set
            {
                m_Wizard = value;
            }
        }

        private DatasourceQuestion m_Question = null;
        [XmlIgnore()]
        public DatasourceQuestion Question
        {
            set { m_Question = value; }
            get { return m_Question; }
        }

        #region State Objects

        /// <summary>
        /// The value that is being entered or deleted by the user - used for adding new list entries
        /// </summary>
        /// <value></value>
        public string TempValue
        {
            // Kept in the state store under the question rather than in a field, so assigning a
            // different PropertyStateStore also switches the value seen here.
            get { return m_State.GetTempValue(m_Question); }
            set { m_State.SetTempValue(m_Question, value); }
        }

        /// <summary>
        /// Hash of the filters in place when the data source returned a data set.
        /// </summary>
        public string LastCacheKey
        {
            get 
            {
                // A missing key reads as an empty string, which StaticData treats as "no earlier
                // fetch" when deciding whether to reapply default values.
                if (m_State.GetLastCacheKey(m_Question) == null)
                {
                    return "";
                }
                else
                {
                    return m_State.GetLastCacheKey(m_Question);
                }
            }
            set { m_State.SetLastCacheKey(m_Question, value); }
        }

        internal bool CheckedDataParent
        {
            // True once CheckDataParent has copied parent values into the filters; the parent
            // change handlers and RefreshStaticData reset it so the copy runs again on the next
            // fetch.
            get { return m_State.GetCheckedDataParent(m_Question); }
            set { m_State.SetCheckedDataParent(m_Question, value); }
        }

        #endregion

        public object ColumnValue(string columnName)
        {
            DataTable result = null;

            // Two pseudo-column names are handled case-insensitively before any other lookup, even
            // in reader mode: "[RowNumber]" gives the 1-based selected row (index 2 returns 3) and
            // "[RowCount]" the row count after selection filtering, so a multiple selection counts
            // only its chosen rows.
            if (columnName.ToLower() == "[rownumber]")
            {
                return SelectedIndex + 1;
            }
            else if (columnName.ToLower() == "[rowcount]")
            {
                return StaticData(true).Rows.Count;
            }

            // Without a reader the value comes from the selection-filtered table, with
            // SelectedIndex as the row position; the skip marker and an empty result or missing
            // selection are returned as values before the column is looked up.
            if (m_DataReader == null)
            {
                result = StaticData(true);
                if (result.TableName == SKIPWITHOUTVALUE)
                {
                    return SKIPWITHOUTVALUE;
                }

                if (SelectedIndex == -1 || result.Rows.Count == 0)
                {
                    return "";
                }

                // An unknown column does not throw: an error text naming the field and this
                // datasource is logged on the wizard as an error and also returned as the value,
                // so it appears wherever the value is used.
                if (result.Columns.Contains(columnName))
                {
                    return result.Rows[SelectedIndex][columnName];
                }
                var errorMessage = "@@DATASOURCE ERROR: Field name not found - \"" + columnName + "\". Datasource: " + this.Name + "@@";
                m_Wizard.AddMessage(new Message(errorMessage, MessageLevel.Error));
                return errorMessage;
            }
            else
            {
                // The reader's current row is the one last reached by DataReaderMoveNext.
                return m_DataReader[columnName];
            }
        }

        /// <summary>
        /// Same lookup by column position, without the pseudo-columns or the missing-field message;
        /// an out-of-range position surfaces as the DataTable's own exception.
        /// </summary>
        public object ColumnValue(int columnIndex)
        {
            if (m_DataReader == null)
            {
                if (SelectedIndex == -1 || StaticData(true).Rows.Count == 0)
                {
                    return "";
                }
                else
                {
                    DataTable result = null;
                    result = StaticData(true);
                    if (result.TableName == SKIPWITHOUTVALUE)
                    {
                        return SKIPWITHOUTVALUE;
                    }
                    return result.Rows[SelectedIndex][columnIndex];
                }
            }
            else
            {
                return m_DataReader[columnIndex];
            }

        }

        /// <summary>
        /// Searches the full, unfiltered table for the first row whose key column, converted with
        /// DatasourceAnswer.ConvertValueToString, equals value; its position becomes SelectedIndex,
        /// or -1 when nothing matches. The case-insensitive variant lowercases both sides. Nothing
        /// happens in reader mode, and any exception during the search leaves SelectedIndex as it
        /// was.
        /// </summary>
        private void SetIndexByKeyValue(string value, string key, bool caseSensitive)
        {
            if (m_DataReader == null)
            {
                DataTable data = null;
                int spot = -1;

                try
                {
                    data = StaticData();
                    string testValue = value.ToLower();
                    foreach (DataRow row in data.Rows)
                    {
                        // spot starts at -1 and is increased before the test, so the first row is
                        // position 0.
                        spot += 1;
                        if (caseSensitive && (DatasourceAnswer.ConvertValueToString(row[key]) == value)
                            || (!caseSensitive && DatasourceAnswer.ConvertValueToString(row[key]).ToLower() == testValue))
                        {
                            this.SelectedIndex = spot;
                            return;
                        }
                    }
                    this.SelectedIndex = -1;
                }
                catch
                { }

            }

        }

        internal void SetIndexByValue(string value)
        {
            SetIndexByKeyValue(value, m_Question.ValueField, true);
        }

        /// <summary>
        /// Display text is matched case-insensitively, so "london" selects a row showing "London".
        /// </summary>
        public void SetIndexByDisplayField(string value)
        {
            SetIndexByKeyValue(value, m_Question.DisplayField, false);
        }

        /// <summary>
        /// Reads all the data from a object.
        /// </summary>
        public DataTable StaticData()
        {
            // Returns the full table for the current filters, regardless of selection.
            return StaticData(false);
        }
        
        /// <summary>
        /// Kept for older callers; the second argument is ignored.
        /// </summary>
        [Obsolete("Use StaticData(bool) instead")]
        public DataTable StaticData(bool onlySelectedValues, bool resetSelectedIfFilterChanged)
        {
            return StaticData(onlySelectedValues);
        }

        /// <summary>
        /// Reads all the data from a object.
        /// </summary>
        public DataTable StaticData(bool onlySelectedValues)
        {
            DataService ds = null;
            DataObject dsObject = null;
            DataFilter criteria = null;
            DataTable result = null;
            string username = null;
            string password = null;
            StringBuilder cacheKey = new StringBuilder();
            string lastKey = null;
            int rowcounter = 0;
            DataTable filteredData = null;
            string filteredDataLastKey = null;

            // Without both a data service and a data object there is nothing to query: the
            // question gets the fetch-failure message and an empty table is returned, which
            // ColumnValue treats as having no rows.
            if (m_Question.DataSourceGuid == System.Guid.Empty
                || m_Question.DataObjectGuid == System.Guid.Empty)
            {
                m_Question.LastValidationMessage = My.Resources.Strings.UnableToFetchData;
                return new DataTable();
            }

            // flush cached data objects when required.
            if (m_RequiresRefresh)
            {
                m_FilteredDatasets.Clear();
                this.m_Datasets.Clear();
                m_RequiresRefresh = false;
            }

            // Parent values must be in the filters before GetCriteria reads them; otherwise the
            // criteria and the cache key would reflect stale parent answers.
            CheckDataParent(false);

            // GetCriteria both returns the filter tree and fills cacheKey from its test clauses;
            // the key picks the entry in m_Datasets and is saved as LastCacheKey for comparison on
            // the next call.
            criteria = GetCriteria(ref cacheKey);
            lastKey = LastCacheKey;
            LastCacheKey = cacheKey.ToString();
            // When the filters changed since the last fetch, default values are reapplied, except
            // while the wizard is loading. On the first fetch lastKey is empty, so only a hidden
            // question with filters gets its defaults here.
            if (cacheKey.ToString() != lastKey)
            {
                if (!string.IsNullOrEmpty(lastKey) || (m_Question.Filters != null && !m_Question.Visibility))
                {
                    if (!m_Question.Wizard.LoadMode)
                    {
                        m_Question.CheckAndSetDefaultValue(false);
                    }
                }
            }

            // Combines criteria with the current selection, so a change in either one misses the
            // filtered cache.
            filteredDataLastKey = cacheKey.ToString() + "@" + SelectedIndex + String.Join(",", SelectedIndices.ToArray());
            if (onlySelectedValues && m_FilteredDatasets.Contains(filteredDataLastKey))
            {
                return (DataTable)m_FilteredDatasets[filteredDataLastKey];
            }
            // next we check for a data set already loaded for the filters.
            if (this.m_Datasets.Contains(cacheKey.ToString()))
            {
                result = (DataTable)m_Datasets[cacheKey.ToString()];
            }
            else
            {
                // A parent that returned the skip table passes the marker into this question's
                // filter values through CheckDataParent, and from there into the key. No query
                // runs, and the marker table is returned without being cached.
                if (cacheKey.ToString().ToLower().Contains(SKIPWITHOUTVALUE.ToLower()))
                {
                    return new DataTable(SKIPWITHOUTVALUE);
                }

                // Only a previous fetch-failure message is cleared before retrying; any other
                // validation message stays.
                if (m_Question.LastValidationMessage == My.Resources.Strings.UnableToFetchData)
                {
                    m_Question.LastValidationMessage = "";
                }

                ds = DataServiceController.GetDataService(m_Question.DataSourceGuid);
                dsObject = DataObjectController.GetDataObject(m_Question.DataObjectGuid);

                // Get the credentials now
                try
                {
                    // Shared credentials come from GetCredentials, which may leave both null;
                    // configured credentials come from the data service record. The last argument
                    // to GetData is true only for a trusted-connection service, in which case
                    // username and password stay null.
                    if (ds.CredentialMethod == CredentialMethodType.UseSharedCredentials)
                    {
                        GetCredentials(ref username, ref password);
                    }
                    else if (ds.CredentialMethod == CredentialMethodType.UseConfiguredCredentials)
                    {
                        username = ds.Username;
                        password = ds.Password;
                    }

                    // Custom data sets skip the data object query: when the provider implements
                    // IQueryProvidedData, the question's CustomData string is passed to QueryData
                    // with the connection string, object name and criteria.
                    if (m_Question.IsCustomDataSet && DatasourceService.Providers.ItemBase(ds.ProviderName) is IQueryProvidedData)
                    {
                        result = ((IQueryProvidedData)DatasourceService.Providers.ItemBase(ds.ProviderName)).QueryData(ds.ConnectionString, (string)m_Question.CustomData, dsObject.Name, criteria);
                    }
                    else
                    {
                        result = DatasourceService.GetData(ds.ProviderName, ds.ConnectionString, dsObject.Name, dsObject.ObjectType, criteria, username, password, ds.CredentialMethod == CredentialMethodType.UseTrustedConnection);
                    }
                }
                catch (Exception ex)
                {
                    // Any failure while resolving credentials or querying sets the question's
                    // validation message and is rethrown as CybevexDatasourceException with the
                    // original as inner exception; nothing is cached.
                    m_Question.LastValidationMessage = My.Resources.Strings.UnableToFetchData;
                    throw new CybevexDatasourceException(My.Resources.Strings.UnableToFetchData, ex);
                }

                // Sorting happens in memory and only when there is more than one row. Each sort
                // field becomes "[Name] Direction," and the trailing comma is trimmed, so fields
                // Name and City give "[Name] X,[City] Y", where X and Y are the direction names.
                // ToTable replaces the result with a sorted copy; if the expression is rejected, a
                // warning is logged and the unsorted table is kept.
                if (m_Question.SortFields.Count > 0 && result.Rows.Count > 1)
                {
                    var orderBy = "";
                    foreach (SortField sf in m_Question.SortFields)
                    {
                        orderBy += "[" + sf.Name + "] " + sf.Direction.ToString() + ",";
                    }
                    
                    try
                    {
                        result.DefaultView.Sort = orderBy.TrimEnd(',');
                        result = result.DefaultView.ToTable();
                    }
                    catch
                    {
                        m_Wizard.AddMessage(new Message("Error sorting data source on question: " + m_Question.Text, MessageLevel.Warning));
                    }
                }

                // A new full table makes any filtered copy stale, so the filtered cache is
                // emptied; an existing entry for the key is removed first because
                // ListDictionary.Add throws on a duplicate key.
                m_FilteredDatasets.Clear();
                if (m_Datasets.Contains(cacheKey.ToString()))
                {
                    m_Datasets.Remove(cacheKey.ToString());
                }
                m_Datasets.Add(cacheKey.ToString(), result);

                // Changed is raised after each real fetch, not after cache hits.
                m_Question.OnChanged(new EventArgs());
            }

            // With no selection (single index -1, or the NONEVALUE sentinel) the result is an
            // empty clone with the same columns. For a multiple selection, rows missing from
            // SelectedIndices are removed from a copy, walking backwards so removals don't shift
            // rows still to be checked: with three rows and indices "0","2", only row 1 goes. A
            // single selection, or a multiple selection with an empty list, returns the whole
            // table.
            if (onlySelectedValues)
            {
                if (!IsSelectionMade)
                {
                    result = result.Clone();
                }
                else if (m_Question.SelectionType == SelectionType.Multiple && SelectedIndices.Count > 0)
                {
                    filteredData = result.Copy();
                    for (rowcounter = result.Rows.Count - 1; rowcounter >= 0; rowcounter += -1)
                    {
                        if (!SelectedIndices.Contains(rowcounter.ToString()))
                        {
                            filteredData.Rows.RemoveAt(rowcounter);
                        }
                    }
                    result = filteredData;
                }

                // Replaces whatever filtered table was cached before.
                m_FilteredDatasets.Clear();
                m_FilteredDatasets.Add(filteredDataLastKey, result);

                return result;
            }
            else
            {
                // This is the same instance stored in m_Datasets, so edits to its rows, as
                // Writeback makes, change the cached data.
                return result;
            }
        }

        private void CreateDataReader()
        {
            // A multiple selection with chosen rows is served from the filtered table, so the
            // reader walks only those rows; otherwise a fresh query runs on every call, bypassing
            // both caches.
            if (m_Question.SelectionType == SelectionType.Multiple && SelectedIndices.Count != 0)
            {
                m_DataReader = this.StaticData(true).CreateDataReader();
                return;
            }

            DataService ds = null;
            DataObject dsObject = null;
            DataFilter criteria = null;
            string username = null;
            string password = null;
            StringBuilder cacheKey = new StringBuilder();

            CheckDataParent(false);

            criteria = GetCriteria(ref cacheKey);

            ds = DataServiceController.GetDataService(m_Question.DataSourceGuid);
            dsObject = DataObjectController.GetDataObject(m_Question.DataObjectGuid);

            if (ds.CredentialMethod == CredentialMethodType.UseSharedCredentials)
            {
                GetCredentials(ref username, ref password);
            }
            else if (ds.CredentialMethod == CredentialMethodType.UseConfiguredCredentials)
            {
                username = ds.Username;
                password = ds.Password;
            }

            // The previous reader is closed before it is replaced.
            if (m_DataReader != null)
            {
                m_DataReader.Close();
            }

            if (m_Question.IsCustomDataSet && DatasourceService.Providers.ItemBase(ds.ProviderName) is IQueryProvidedData)
            {
                m_DataReader = ((IQueryProvidedData)DatasourceService.Providers.ItemBase(ds.ProviderName)).QueryData(ds.ConnectionString, (string)m_Question.CustomData, dsObject.Name, criteria).CreateDataReader();
            }
            else
            {
                m_DataReader = DatasourceService.GetDataReader(ds.ProviderName, ds.ConnectionString, dsObject.Name, dsObject.ObjectType, criteria, username, password, 
                    ds.CredentialMethod == CredentialMethodType.UseTrustedConnection);
            }
        }

        /// <summary>
        /// Clears CheckedDataParent so the next fetch recopies parent values, pushes this
        /// question's values to its dependents and raises Changed. When this source uses a
        /// RepeatingPropertyState and the sending question has a different store, the same three
        /// steps run inside PropertyStateStore.ForEachPathPartial with the sender's store.
        /// </summary>
        internal void OnParentFilterChanged(object sender, EventArgs e)
        {
            if ((this.PropertyStateStore is RepeatingPropertyState) && sender is Question
                && !ReferenceEquals(((Question)sender).PropertyStateStore, PropertyStateStore))
            {
                // If we are a repeating state, refresh ourselves (signified in Question.OnDataSourceChanged)
                this.PropertyStateStore.ForEachPathPartial(((Question)sender).PropertyStateStore, false, delegate()
                {
                    CheckedDataParent = false;
                    OnSelectionChanged();
                    m_Question.OnChanged(new EventArgs());
                });

            }
            else
            {
                CheckedDataParent = false;
                OnSelectionChanged();
                m_Question.OnChanged(new EventArgs());
            }
        }

        /// <summary>
        /// Same refresh as OnParentFilterChanged, except the store compared against is passed in
        /// instead of being taken from the sender.
        /// </summary>
        internal void OnParentFilterSelected(object sender, SelectedEventArgs e, PropertyState state)
        {
            if ((this.PropertyStateStore is RepeatingPropertyState) && !ReferenceEquals(state, PropertyStateStore))
            {
                // If we are a repeating state, refresh ourselves (signified in Question.OnDataSourceChanged)
                this.PropertyStateStore.ForEachPathPartial(state, false, delegate()
                {
                    CheckedDataParent = false;
                    OnSelectionChanged();
                    m_Question.OnChanged(new EventArgs());
                });

            }
            else
            {
                CheckedDataParent = false;
                OnSelectionChanged();
                m_Question.OnChanged(new EventArgs());
            }
        }

        /// <summary>
        /// Refresh relevent source to this datasource data.
        /// For use with questions that are parents or are dependent on data source answers in their filters.
        /// For example: DataSource child/dependent questions and datasource question answers
        /// </summary>
        public void OnSelectionChanged()
        {
            // Only parent questions push values. With multiple selection, each answer gets one
            // output value per selected row, or an empty list when no rows are selected. With
            // single selection, each answer gets its current output value, or an empty string when
            // no row is selected.
            if (m_Question.IsParentQuestion)
            {
                if (m_Question.SelectionType == SelectionType.Multiple)
                {
                    DataTable dt = m_Question.DataSource.StaticData(true);
                    List<object> values = null;

                    // Update all the answers for this question
                    foreach (DatasourceAnswer da in Question.Answers)
                    {
                        values = new List<object>();

                        foreach (DataRow dr in dt.Rows)
                        {
                            values.Add(da.OutputValue(dr));
                        }

                        // Send blank if nothing 
                        da.OnValuesChanged(new ValuesEventArgs(values));
                    }
                }
                else if (SelectedIndex > -1)
                {
                    foreach (Answer ans in Question.Answers)
                    {
                        ans.OnValueChanged(new ValueEventArgs("", ans.OutputValue()));
                    }
                }
                else
                {
                    foreach (Answer ans in Question.Answers)
                    {
                        ans.OnValueChanged(new ValueEventArgs("", ""));
                    }
                }
            }
        }

        /// <summary>
        /// Selected value in datasource
        /// </summary>
        /// <value></value>
        public int SelectedIndex
        {
            get
            {
                return m_State.GetSelectedIndex(m_Question);
            }

            set
            {
                // Notifications run only when the stored index changes or a refresh is pending;
                // the state is written first so handlers read the new index.
                if (m_State.GetSelectedIndex(m_Question) != value || m_RequiresRefresh)
                {
                    m_State.SetSelectedIndex(m_Question, value);

                    // update the source if it is one this datasource depends on
                    OnSelectionChanged();

                    m_Question.OnChanged(new EventArgs());
                }
            }
        }

        /// <summary>
        /// Multiple selected values in datasource
        /// </summary>
        /// <value></value>
        public List<string> SelectedIndices
        {
            get
            {
                // A missing list is created and stored on first read, so the getter never returns
                // null.
                if (m_State.GetSelectedIndices(m_Question) == null)
                {
                    m_State.SetSelectedIndices(m_Question, new List<string>());
                }
                return m_State.GetSelectedIndices(m_Question);
            }
            set
            {
                bool changed = false;
                List<string> current = null;

                current = m_State.GetSelectedIndices(m_Question);
                // Change detection compares elements in order, so the same indices in a different
                // order count as a change, and a null on either side always does. The new list is
                // stored even when unchanged, but notifications fire only on a change.
                if (current == null || value == null)
                {
                    changed = true;
                }
                else if (current.Count != value.Count)
                {
                    changed = true;
                }
                else
                {
                    for (int indexCounter = 0; indexCounter <= value.Count - 1; indexCounter++)
                    {
                        if (current[indexCounter] != value[indexCounter])
                        {
                            changed = true;
                            break; 
                        }
                    }
                }

                m_State.SetSelectedIndices(m_Question, value);
                if (changed)
                {
                    OnSelectionChanged();
                    m_Question.OnChanged(new EventArgs());
                }
            }
        }

        /// <summary>
        /// Marks both caches for flushing on the next fetch and pushes current values to dependents
        /// right away.
        /// </summary>
        public void RefreshProvidedData()
        {
            m_RequiresRefresh = true;
            OnSelectionChanged();
        }
        /// <summary>
        /// Marks both caches for flushing and forces parent values to be recopied on the next
        /// fetch, without notifying anyone.
        /// </summary>
        public void RefreshStaticData()
        {
            m_RequiresRefresh = true;
            CheckedDataParent = false;
        }

        /// <summary>
        /// Writes value back in to the dataset, backed by a data service, for later commit when
        /// the survey completes
        /// </summary>
        /// <param name="fieldName"></param>
        /// <param name="writeValue"></param>
        /// <remarks></remarks>
        public void Writeback(string fieldName, string writeValue)
        {
            DataTable data = null;

            // return if the value to write back is null
            if (string.IsNullOrEmpty(writeValue))
            {
                return;
            }

            try
            {
                // The value goes into the cached full table, not a copy, so CommitWriteback later
                // sends this same table; every row the current filters returned gets the value. A
                // missing column makes this a no-op, and any exception is swallowed.
                data = StaticData();

                if (data.Columns.Contains(fieldName))
                {
                    // If no rows exist, we need to insert one to hold the value
                    if (data.Rows.Count == 0)
                    {
                        // An empty result gets a new row only when the data service allows
                        // inserts; otherwise the loop below finds no rows and nothing is written.
                        DataService ds = DataServiceController.GetDataService(m_Question.DataSourceGuid);
                        if (ds.AllowInsert)
                        {
                            CreateNewRow(data);
                        }
                    }

                    foreach (DataRow row in data.Rows)
                    {
                        row[fieldName] = writeValue;
                    }
                }
            }
            catch
            { }
        }

        /// <summary>
        /// Called to write data back to the data source
        /// </summary>
        /// <remarks></remarks>
        public void CommitWriteback()
        {
            DataService ds = null;
            DataObject dsObject = null;
            DataFilter criteria = null;
            DataTable result = null;
            string username = null;
            string password = null;
            StringBuilder cacheKey = new StringBuilder();

            // Writeback is always done after all the filters resolved
            criteria = GetCriteria(ref cacheKey);

            // Writeback values to datasource
            if (m_Datasets.Contains(cacheKey.ToString()))
            {
                result = (DataTable)m_Datasets[cacheKey.ToString()];

                // Only a table already fetched under the current filters is sent, so if the
                // filters changed after Writeback, the key differs and nothing is committed.
                // Credentials resolve as in StaticData, and the refresh flag then makes the next
                // read refetch.
                ds = DataServiceController.GetDataService(m_Question.DataSourceGuid);
                dsObject = DataObjectController.GetDataObject(m_Question.DataObjectGuid);

                if (ds.CredentialMethod == CredentialMethodType.UseSharedCredentials)
                {
                    GetCredentials(ref username, ref password);
                }
                else if (ds.CredentialMethod == CredentialMethodType.UseConfiguredCredentials)
                {
                    username = ds.Username;
                    password = ds.Password;
                }

                DatasourceService.Update(ds.ProviderName, ds.ConnectionString, DatabaseObject, dsObject.ObjectType, criteria, result, username, password, ds.CredentialMethod == CredentialMethodType.UseTrustedConnection);
                m_RequiresRefresh = true;
            }
        }

        /// <summary>
        /// Creates a new row in the datasource for writeback
        /// </summary>
        /// <remarks></remarks>
        private void CreateNewRow(DataTable data)
        {
            // The table is empty when this is called, so the added row is always row 0. Each user
            // filter whose column exists and is not auto-increment then writes its value into that
            // row; values the column rejects are skipped.
            DataRow row = data.NewRow();
            data.Rows.Add(row);

            foreach (UserFilter uf in m_Question.UserFilters)
            {
                if (data.Columns.Contains(uf.FieldName) && !data.Columns[uf.FieldName].AutoIncrement)
                {
                    try
                    {
                        data.Rows[0][uf.FieldName] = uf.Value;
                    }
                    catch
                    { }
                }
            }
        }

        /// <summary>
        /// Fills the references only when RequiresCredentials is set and a credential is stored for
        /// the wizard's user and this data service; otherwise they keep what the caller passed in,
        /// which is null in every caller here.
        /// </summary>
        private void GetCredentials(ref string username, ref string password)
        {
            if (RequiresCredentials)
            {
                DataServiceCredential creds = DataServiceCredentialController.GetDataServiceCredential(Wizard.UserID, m_Question.DataSourceGuid);
                if (creds != null)
                {
                    username = creds.Username;
                    password = creds.Password;
                }
            }
        }
        
        /// <summary>
        /// If we have a filter with a parent, set it's current value to the parents value
        /// </summary>
        /// <remarks>This method is required rather than a query as some data questions don't get a data reader.
        /// ie. those that cannot be visible and only acts as a data store.</remarks>
        public void CheckDataParent(bool forceReCheck)
        {
            // Runs once until CheckedDataParent is cleared, unless forceReCheck is true; with no
            // filters nothing happens and the flag stays false.
            if (m_Question.Filters != null
                && (!CheckedDataParent || forceReCheck))
            {
                CheckDataParentRecursive(m_Question.Filters, forceReCheck);
                CheckedDataParent = true;
            }
        }
        
        private void CheckDataParentRecursive(Filter currentfilter, bool forceReCheck)
        {
            object val = null;
            Question parentQuestion;
            DataTable data;
            string valueList;
            Answer ans;
            // And/Or nodes recurse; each Test node that names a parent question has its Value
            // overwritten from that parent's current answer. An exception inside one test clause,
            // such as a failed lookup, leaves that clause's value unchanged while the remaining
            // clauses are still processed.
            if (currentfilter.Type == ClauseType.Or || currentfilter.Type == ClauseType.And)
            {
                foreach (Filter subFilter in currentfilter.SubClauses)
                {
                    CheckDataParentRecursive(subFilter, forceReCheck);
                }
            }
            else if (currentfilter.Type == ClauseType.Test)
            {
                try
                {
                    if (currentfilter.ParentQuestionGuid != System.Guid.Empty)
                    {
                        parentQuestion = m_Wizard.FindQuestion(currentfilter.ParentQuestionGuid);

                        switch (parentQuestion.QuestionTypeID)
                        {
                            case QuestionType.QuestionTypeEnum.Datasource:
                                if (!string.IsNullOrEmpty(currentfilter.ParentFieldName))
                                {
                                    // Aggregate filters join the chosen rows' field values with
                                    // "|", so rows "A" and "B" give "A|B". A skip table from the
                                    // parent has no rows, so the value is the bare skip marker.
                                    if (currentfilter.IsAggregate)
                                    {
                                        data = ((DatasourceQuestion)parentQuestion).DataSource.StaticData(true);
                                        valueList = "";
                                        if (data.TableName == SKIPWITHOUTVALUE)
                                        {
                                            valueList = SKIPWITHOUTVALUE;
                                        }
                                        foreach (DataRow dr in data.Rows)
                                        {
                                            valueList += dr[currentfilter.ParentFieldName] + "|";
                                        }

                                        if (valueList.EndsWith("|"))
                                        {
                                            valueList = valueList.Remove(valueList.Length - 1);
                                        }
                                        val = valueList;
                                    }
                                    else
                                    {
                                        // Non-aggregate filters take the parent's current column
                                        // value; DBNull becomes a null filter value, anything else
                                        // its string form.
                                        val = ((DatasourceQuestion)parentQuestion).DataSource.ColumnValue(currentfilter.ParentFieldName);
                                    }

                                    if (ReferenceEquals(val, System.DBNull.Value))
                                    {
                                        currentfilter.Value = null;
                                    }
                                    else
                                    {
                                        currentfilter.Value = val.ToString();
                                    }
                                }
                                break;
                            case QuestionType.QuestionTypeEnum.UserPrompt:
                            case QuestionType.QuestionTypeEnum.Label:
                                // With an answer named, the value is read through that answer's
                                // Question rather than directly from parentQuestion.
                                if (currentfilter.ParentAnswerGuid != System.Guid.Empty)
                                {
                                    val = parentQuestion.Answers.FindAnswer(currentfilter.ParentAnswerGuid).Question.Value;
                                }
                                else
                                {
                                    val = parentQuestion.Value;
                                }
                                if (val == null)
                                {
                                    currentfilter.Value = null;
                                }
                                else
                                {
                                    currentfilter.Value = val.ToString();
                                }
                                break;
                            // These types read the named answer's output value; a null output
                            // gives a null filter value.
                            case QuestionType.QuestionTypeEnum.AddressPrompt:
                            case QuestionType.QuestionTypeEnum.Variable:
                            case QuestionType.QuestionTypeEnum.ConstantValue:
                                ans = parentQuestion.Answers.FindAnswer(currentfilter.ParentAnswerGuid);
                                val = ((Answer)ans).OutputValue();
                                if (val == null)
                                {
                                    currentfilter.Value = null;
                                }
                                else
                                {
                                    currentfilter.Value = val.ToString();
                                }
                                break;
                            case QuestionType.QuestionTypeEnum.GroupLogic:
                                if (currentfilter.ParentAnswerGuid != System.Guid.Empty)
                                {
                                    // With a specific answer, its tag value is used; without one,
                                    // the loop below leaves val null when no answer is selected,
                                    // giving a null filter value.
                                    val = ((GroupLogicAnswer)parentQuestion.Answers.FindAnswer(currentfilter.ParentAnswerGuid)).TagValue;
                                }
                                else
                                {
                                    // The tag values of all selected answers are joined, each followed by "|".
                                    foreach (Answer a in parentQuestion.Answers)
                                    {
                                        if (a.Selected)
                                        {
                                            val = (string)val + ((GroupLogicAnswer)a).TagValue + "|";
                                        }
                                    }
                                }
                                currentfilter.Value = val == null ? (string)null : (string)val;
                                break;
                            default:
                                // Other types set the value only for a logic question with a named
                                // answer; otherwise the filter keeps its current value.
                                if (currentfilter.ParentAnswerGuid != System.Guid.Empty
                                    && parentQuestion is LogicQuestion)
                                {
                                    currentfilter.Value = ((LogicAnswer)parentQuestion.Answers.FindAnswer(currentfilter.ParentAnswerGuid)).TagValue;
                                }
                                break;
                        }
                    }
                }
                catch
                {
                }
            }
        }
        
        /// <summary>
        /// Gets the criteria for the call to the data provider. This is a temp filter
        /// for the query only, not where it is stored.
        /// </summary>
        /// <returns></returns>
        public Cybevex.Model.DataFilter GetCriteria(ref StringBuilder cacheKey)
        {
            // Without user filters the result is a clone of the question's filters, or null when
            // it has none. With user filters, an And root holds the cloned filters plus one Equals
            // test for each user filter that has a non-empty value.
            DataFilter combinedFilters = null;

            // If no UserFilters, Just get the Filters
            if (m_Question.UserFilters.Count == 0)
            {
                if (m_Question.Filters != null)
                {
                    combinedFilters = m_Question.Filters.CloneAsDataFilter();
                }
            }
            else
            {
                // create a temporary filter to apply (add the filters plus user filters)
                combinedFilters = new DataFilter();
                combinedFilters.DataFilterType = ClauseType.And;

                if (m_Question.Filters != null)
                {
                    combinedFilters.SubFilters.Add(m_Question.Filters.CloneAsDataFilter());
                }

                foreach (UserFilter UserFilter in m_Question.UserFilters)
                {
                    if (!string.IsNullOrEmpty(UserFilter.Value))
                    {
                        combinedFilters.SubFilters.Add(new DataFilter() { DataFilterType = ClauseType.Test, CompareType = ComparisonType.Equals, FieldName = UserFilter.FieldName, FieldValue = UserFilter.Value });
                    }
                }
            }

            GetCriteriaRecursive(combinedFilters, cacheKey);

            return combinedFilters;
        }

        /// <summary>
        /// Appends, for each test clause in tree order, its field name and, when it has a value,
        /// the comparison type and value: a Country Equals "UK" test adds "CountryEqualsUK". A null
        /// tree adds nothing, leaving the key empty.
        /// </summary>
        private void GetCriteriaRecursive(DataFilter combinedFilters, StringBuilder cacheKey)
        {
            if (combinedFilters == null)
            {
                return;
            }

            if (combinedFilters.DataFilterType == ClauseType.Or
                || combinedFilters.DataFilterType == ClauseType.And)
            {
                foreach (DataFilter subfilter in combinedFilters.SubFilters)
                {
                    GetCriteriaRecursive(subfilter, cacheKey);
                }
            }
            else if (combinedFilters.DataFilterType == ClauseType.Test)
            {
                cacheKey.Append(combinedFilters.FieldName);
                if (combinedFilters.FieldValue != null)
                {
                    cacheKey.Append(combinedFilters.CompareType);
                    cacheKey.Append(combinedFilters.FieldValue);
                }
            }
        }

        public PropertyState PropertyStateStore
        {
            get
            {
                return m_State;
            }
            set
            {
                // A null assignment is ignored. The selected index moves from the old store to the
                // new one (0 when there was none), and the filter tree is given the same store.
                if (value != null)
                {
                    int curIndex = 0;
                    if (m_State != null)
                    {
                        curIndex = m_State.GetSelectedIndex(m_Question);
                    }
                    m_State = value;
                    m_State.SetSelectedIndex(m_Question, curIndex);
                    if (m_Question.Filters != null)
                    {
                        m_Question.Filters.PropertyStateStore = value;
                    }
                }
            }
        }

        public bool IsSelectionMade
        {
            get
            {
                // A multiple selection with an empty index list still counts as a selection.
                if (m_Question.SelectionType == SelectionType.Single && this.SelectedIndex == -1)
                {
                    return false;
                }
                else if (m_Question.SelectionType == SelectionType.Multiple 
                    && this.SelectedIndices.Count == 1 && this.SelectedIndices[0] == NONEVALUE)
                {
                    return false;
                }
                return true;
            }
        }

        /// <summary>
        /// Close the data reader and refresh subsequent queries
        /// </summary>
        internal void DataReaderClose()
        {
            // Closing also flags the caches for flushing and parent values for recheck, so table
            // reads after reader iteration query again.
            if (m_DataReader != null)
            {
                m_DataReader.Close();
                m_DataReader = null;
            }
            this.RefreshStaticData();
        }

        /// <summary>
        /// Open the data reader for iterating through the data source
        /// </summary>
        internal void DataReaderOpen()
        {
            // The index starts at -1, so the first DataReaderMoveNext brings it to 0 along with
            // the reader's first row; the state is written directly, bypassing SelectedIndex's
            // notifications.
            CreateDataReader();
            m_State.SetSelectedIndex(m_Question, -1);
        }

        /// <summary>
        /// Move to the next row of the data reader datasource
        /// </summary>
        /// <returns>true if next row exists and the spot in the source is updated</returns>
        internal bool DataReaderMoveNext()
        {
            if (m_DataReader != null)
            {
                // The index advances before Read, so after the last row one more call leaves it
                // one past the end while Read returns false. Without a reader the method returns
                // false and leaves the index alone.
                m_State.SetSelectedIndex(m_Question, m_State.GetSelectedIndex(m_Question) + 1);
                return m_DataReader.Read();
            }
            return false;
        }
    }
}
