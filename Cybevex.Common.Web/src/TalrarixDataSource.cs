/*
 * Supplies the rows for a datasource question in a wizard session, either as a cached DataTable or
 * as a forward-only reader. GetData builds the table in one of three ways: from the answers of a
 * QA repeater's rows, from a nested table column of a hierarchical parent question's data, or by
 * querying an external provider through the extension service. It then sorts the table and stores
 * it under a cache key built from the question's filter criteria. It can also narrow the result to
 * the selected rows and cache that separately. The reader path works as a sequence: DataReaderOpen
 * creates the reader and resets the question's SelectedIndex, each DataReaderMoveNext advances
 * both, and ColumnValueInternal reads the current reader row until DataReaderClose disposes it.
 * While no reader is open, column and key lookups fall back to the base class.
 */
using System;
using System.Collections.Generic;
using Cybevex.Extension.Datasource;
using Cybevex.Model;
using Cybevex.QAWizard;
using Design = Cybevex.QAWizard.Design;
using Cybevex.Controller;
using System.Data;
using Cybevex.Common.Extensions;
using System.Globalization;
using System.Text;
using System.Diagnostics;
using Cybevex.ExtensionService;

namespace Cybevex.Common.Web
{
    /// <summary>
    /// Overrides the base data source so that, while a reader is open, column lookups read the
    /// reader's current row, and key-based index lookups do nothing or report no match.
    /// </summary>
    [Serializable]
    public sealed class TalrarixDataSource : BaseDataSource
    {
        /// <summary>
        /// Non-null exactly while a reader is open. IsDataReaderOpen tests it, and
        /// ColumnValueInternal, SetIndicesByKeyValue and GetIndexByKeyValue choose between reader
        /// and base behaviour on it.
        /// </summary>
        private IDataReader m_DataReader;

        /// <summary>
        /// Two pseudo-columns are handled first. "[rownumber]" returns a 1-based position: a
        /// selectedIndex of 0 gives 1, and with no index the question's SelectedIndex is used,
        /// which tracks the reader row during iteration. "[rowcount]" returns RowCount(true).
        /// </summary>
        protected override object ColumnValueInternal(int? selectedIndex, string columnName, bool onlySelectedValues)
        {
            if (columnName.EqualsIgnoreCase("[rownumber]"))
            {
                if (selectedIndex.HasValue)
                {
                    return selectedIndex + 1;
                }
                return this.Question.SelectedIndex + 1;
            }
            else if (columnName.EqualsIgnoreCase("[rowcount]"))
            {
                return this.RowCount(true);
            }
            //Nothing selected returns an empty string.
            else if ((selectedIndex == -1 || (!selectedIndex.HasValue && this.Question.SelectedIndex == -1)))
            {
                return string.Empty;
            }

            if (m_DataReader == null)
            {
                // No open reader, so the base class resolves the value from its own data.
                return base.ColumnValueInternal(selectedIndex, columnName, onlySelectedValues);
            }

            // The reader indexer ignores selectedIndex and reads whichever row the last Read
            // positioned it on.
            return m_DataReader[columnName];
        }

        /// <summary>
        /// Positional counterpart of the name lookup. It skips the pseudo-column and
        /// empty-selection checks and reads the current reader row by ordinal when a reader is
        /// open.
        /// </summary>
        protected override object ColumnValueInternal(int selectedIndex, int columnIndex, bool onlySelectedValues)
        {
            if (m_DataReader == null)
            {
                return base.ColumnValueInternal(selectedIndex, columnIndex, onlySelectedValues);
            }

            return m_DataReader[columnIndex];
        }

        /// <summary>
        /// While a reader is open this does nothing, so no indices are set from key values during
        /// reader iteration.
        /// </summary>
        protected override void SetIndicesByKeyValue(List<string> values, string key, bool caseSensitive)
        {
            if (m_DataReader == null)
            {
                base.SetIndicesByKeyValue(values, key, caseSensitive);
            }
        }

        /// <summary>
        /// While a reader is open, every lookup reports -1, meaning no matching index.
        /// </summary>
        public override int GetIndexByKeyValue(string value, string key, bool caseSensitive, bool determineDefault, Answer answer)
        {
            if (m_DataReader == null)
            {
                return base.GetIndexByKeyValue(value, key, caseSensitive, determineDefault, answer);
            }

            return -1;
        }

        /// <summary>
        /// Builds or reuses the question's full table, keyed by its filter criteria, and optionally
        /// narrows it to the selected rows. The caches m_Datasets and m_FilteredDatasets, plus
        /// LastCacheKey, are read and replaced here. CacheOnly skips refresh, filter checks and
        /// default evaluation, and returns cached data without comparing keys.
        /// </summary>
        public override IDataResult GetData(bool onlySelectedValues, bool determineDefault)
        {
            // Under 2014 compatibility an inactive question yields an empty table, and
            // LastCacheKey is cleared so the next active call is treated as a key change.
            if (Question.WizardFragment.IsCompatible(Design.CompatibilityLevel.Version2014) && !Question.IsActive)
            {
                this.LastCacheKey = null;
                //Inactive questions have no edge path to get here. Return empty table to data engine.
                return new DataTableDataResult(new DataTable());
            }

            // A leftover "unable to fetch" message from an earlier call is cleared up front. It is
            // set again below if the fetch still fails.
            var invalidString = Question.UnableToFetchDataString;
            if (Question.LastValidationMessage == invalidString)
            {
                Question.LastValidationMessage = "";
            }

            // Only a missing data source and a missing hierarchy parent together stop the fetch. A
            // hierarchical question needs no source or object of its own.
            if (Question.DatasourceQuestionModel.DataSourceGuid == Guid.Empty || Question.DatasourceQuestionModel.DataObjectGuid == Guid.Empty)
            {
                if (Question.DatasourceQuestionModel.DataSourceHierarchyGuid == Guid.Empty)
                {
                    //No datasource assigned
                    Question.LastValidationMessage = invalidString;
                    return new DataTableDataResult(new DataTable());
                }
            }

            DataTable data = null;
            // dataDiffExpected is captured before the flag is reset further down, so the
            // value-changed event after a fresh fetch uses the caller's earlier setting.
            var dataKeyUnFiltered = NewCacheList();
            var dataDiffExpected = DataDiffExpected;

            if (!this.CacheOnly)
            {
                // A pending refresh drops both caches so the key comparisons below cannot match
                // and the data is fetched again.
                if (this.RequiresRefresh)
                {
                    m_FilteredDatasets = new KeyValuePair<List<string>, IDataResult>(null, null);
                    m_Datasets = new KeyValuePair<List<string>, IDataResult>(null, null);
                    this.RequiresRefresh = false;
                }

                Question.CheckFilters(false);
            }

            StringBuilder Troubleshooting = null;
            // A buffer is only allocated when the session collects troubleshooting output.
            // GetCriteria and the timing record below receive null otherwise.
            if (Question.WizardFragment.WizardSession.Troubleshooting.HasTroubleshooting)
                Troubleshooting = new StringBuilder();

            // GetCriteria fills dataKeyUnFiltered with the cache-key parts for the current filters
            // and returns the criteria passed to filtering and providers.
            var filterCriteria = Question.GetCriteria(dataKeyUnFiltered, Troubleshooting);

            // The previous key is kept so a change in filter inputs can trigger re-evaluation of
            // the default value.
            List<string> oldKey = LastCacheKey;
            var dataKey = dataKeyUnFiltered;
            this.LastCacheKey = dataKey;

            //Only determine default when we are not in a discovery mode
            if (!this.CacheOnly && determineDefault)
            {
                // Defaults are re-applied when the key changed from a known earlier key, but not
                // while an answer file is loading. They are also re-applied when the default
                // refers to another question and the current selection still equals the evaluated
                // default.
                if (!CompareKeys(dataKey, oldKey) && oldKey != null && !Question.WizardFragment.WizardSession.AnswerFileLoadMode)
                {
                    Question.CheckAndSetDefaultValue();
                }
                else if (Question.DefaultHasQuestionRef && Question.SelectedIndex == Question.EvaluatedIndex)
                {
                    //Route to destination may have been different, need to reevaluate
                    Question.CheckAndSetDefaultValue();
                }
            }

            // The filtered key extends the data key with the single selection, the comma-joined
            // multiple selections and, for hierarchical questions, the parent's repeat row. A
            // change to any of these invalidates the filtered cache only.
            var filteredKey = NewFilteredCacheList();
            filteredKey.AddRange(dataKey);
            filteredKey.Add(Question.SelectedIndex.ToString());
            filteredKey.Add(string.Join(",", Question.SelectedIndices));
            if (Question.HierarchicalDataParent != null)
                filteredKey.Add(Question.HierarchicalDataParent.RepeatRowIndex.ToString());

            if (!this.CacheOnly)
            {
                // Cleared here so later calls raise value-changed events normally. The copy taken
                // above still governs this call.
                DataDiffExpected = false;
            }

            //If our filtered datatables are the same we can just return the filtered.
            if (onlySelectedValues && (CacheOnly || CompareKeys(m_FilteredDatasets.Key, filteredKey)))
            {
                // The cached selection-filtered result is returned when its key matches. In
                // CacheOnly mode it is returned without comparing keys.
                return m_FilteredDatasets.Value;
            }

            if (CacheOnly || CompareKeys(m_Datasets.Key, dataKey))
            {
                // The full table is reused when the data key matches, or unconditionally in
                // CacheOnly mode, and the fetch and sort steps are skipped.
                data = ((DataTableDataResult)m_Datasets.Value).DataTable;
            }
            else
            {
                // A key containing the "[SkipWithoutValue]" marker returns a skip result before
                // any fetch, and neither cache is touched.
                if (dataKey.Contains("[SkipWithoutValue]"))
                {
                    return new SkipDataResult();
                }

                // Repeater source: the table's columns mirror the non-repeating questions of the
                // page or section identified by DataObjectGuid, and there is one row per repeat
                // instance.
                if (Question.DatasourceQuestionModel.IsQARepeater)
                {
                    data = new DataTable();
                    var rs = Question.WizardFragment.FindRepeater(Question.DatasourceQuestionModel.DataObjectGuid, Question.LayoutRepeatParent);
                    IEnumerable<Design.Question> qns = null;
                    if (rs is Page)
                    {
                        qns = ((Page)rs).PageModel.NonRepeatingQuestions();
                    }
                    else if (rs is Section)
                    {
                        qns = ((Section)rs).SectionModel.NonRepeatingQuestions();
                    }

                    // "[RowId]" holds each repeat row's instance id, written from
                    // CurrentRowInstanceId below.
                    data.Columns.Add("[RowId]");

                    foreach (Design.Question qn in qns)
                    {
                        // Single-value questions get a column named "Q" plus the question ID.
                        // Multi-answer questions get one column per answer, "Q" plus question ID,
                        // a dot and the answer ID; question 12 with answer 3 gives "Q12.3".
                        string colName = "Q" + qn.ID;
                        if (qn is Design.UserPromptQuestion)
                        {
                            // Numeric and currency prompts become decimal columns, date prompts
                            // DateTime columns, and any other prompt a string column.
                            if (((Design.UserPromptQuestion)qn).ValidationType == ValidationType.Numeric ||
                                ((Design.UserPromptQuestion)qn).ValidationType == ValidationType.Currency)
                            {
                                data.Columns.Add(colName, typeof(decimal));
                            }
                            else if (((Design.UserPromptQuestion)qn).ValidationType == ValidationType.DateType)
                            {
                                data.Columns.Add(colName, typeof(DateTime));
                            }
                            else
                            {
                                data.Columns.Add(colName, typeof(string));
                            }
                        }
                        else if (qn is Design.DatasourceQuestion)
                        {
                            foreach (Design.Answer ans in qn.Answers)
                            {
                                // Column type follows each answer's conversion type: Date to
                                // DateTime, Number to decimal, anything else to string.
                                switch (((Design.DatasourceAnswer)ans).DataConvertType)
                                {
                                    case Design.DataConvertType.Date:
                                        data.Columns.Add(colName + "." + ans.ID, typeof(DateTime));
                                        break;
                                    case Design.DataConvertType.Number:
                                        data.Columns.Add(colName + "." + ans.ID, typeof(decimal));
                                        break;
                                    default:
                                        data.Columns.Add(colName + "." + ans.ID, typeof(string));
                                        break;
                                }
                            }
                        }
                        else if (qn is Design.LogicQuestion || qn is Design.ButtonQuestion)
                        {
                            // Logic and button answers become boolean columns holding each
                            // answer's Selected state.
                            foreach (Design.Answer ans in qn.Answers)
                            {
                                data.Columns.Add(colName + "." + ans.ID, typeof(bool));
                            }
                        }
                        else if (qn is Design.AddressQuestion || qn is Design.CustomQuestion || qn is Design.VariableQuestion)
                        {
                            foreach (Design.Answer ans in qn.Answers)
                            {
                                data.Columns.Add(colName + "." + ans.ID, typeof(string));
                            }
                        }
                        else if (qn is Design.NumericQuestion)
                        {
                            data.Columns.Add(colName, typeof(decimal));
                        }
                        else if (qn is Design.RichTextQuestion)
                        {
                            data.Columns.Add(colName, typeof(string));
                        }
                    }

                    // The callback runs once per repeat row. The questions are fetched inside it
                    // so that each row reads the answers in effect for that iteration.
                    rs.RepeatSourceForEach((i) =>
                        {
                            var row = data.NewRow();
                            var questions = WizardFragment.GetAllNonRepeatingQuestions(rs);
                            // Cells that the branches below do not assign stay DBNull, because
                            // every write is guarded by a type or null check.
                            row["[RowId]"] = rs.CurrentRowInstanceId;

                            foreach (Question qn in questions)
                            {
                                string colName = "Q" + qn.ID;
                                if (qn is LogicQuestion)
                                {
                                    foreach (Answer ans in (List<Answer>)qn.Answers)
                                    {
                                        row[colName + "." + ans.ID] = ans.Selected;
                                    }
                                }
                                else if (qn is NumericQuestion ||
                                    (qn is UserPromptQuestion && (((UserPromptQuestion)qn).UserPromptQuestionModel.ValidationType == ValidationType.Numeric || ((UserPromptQuestion)qn).UserPromptQuestionModel.ValidationType == ValidationType.Currency)))
                                {
                                    // Only a decimal value is stored, matching the decimal column
                                    // created above. Anything else leaves the cell empty.
                                    var val = qn.Value;
                                    if (val is decimal)
                                    {
                                        row[colName] = (decimal)val;
                                    }
                                }
                                else if (qn is UserPromptQuestion && ((UserPromptQuestion)qn).UserPromptQuestionModel.ValidationType == ValidationType.DateType)
                                {
                                    // Only a DateTime value is stored, matching the DateTime
                                    // column created for date prompts.
                                    var val = qn.Value;
                                    if (val is DateTime)
                                    {
                                        row[colName] = (DateTime)val;
                                    }
                                }
                                else if (qn is DatasourceQuestion)
                                {
                                    // Values are written as invariant-culture strings even where
                                    // the column was typed as DateTime or decimal. An exception
                                    // while reading answers leaves the remaining answers of that
                                    // question unset and moves on.
                                    try
                                    {
                                        foreach (Answer ans in (List<Answer>)qn.Answers)
                                        {
                                            var val = ans.OutputValue();
                                            if (val != null)
                                            {
                                                row[colName + "." + ans.ID] = Convert.ToString(val, CultureInfo.InvariantCulture);
                                            }
                                        }
                                    }
                                    catch
                                    {
                                    }
                                }
                                else if (qn is AddressQuestion || qn is CustomQuestion || qn is VariableQuestion)
                                {
                                    foreach (Answer ans in (List<Answer>)qn.Answers)
                                    {
                                        var val = ans.OutputValue();
                                        if (val != null)
                                        {
                                            // Non-null answer values are stored as
                                            // invariant-culture strings, so number formatting does
                                            // not depend on the server culture.
                                            row[colName + "." + ans.ID] = Convert.ToString(val, CultureInfo.InvariantCulture);
                                        }
                                    }
                                }
                                else if (qn is UserPromptQuestion || qn is RichTextQuestion)
                                {
                                    var val = qn.Value;
                                    if (val != null)
                                    {
                                        // Plain prompts and rich text store their whole value as
                                        // an invariant-culture string in the single column.
                                        row[colName] = Convert.ToString(val, CultureInfo.InvariantCulture);
                                    }
                                }
                            }

                            data.Rows.Add(row);
                        });

                    // Filtering is applied after all repeat rows are built, using the criteria
                    // gathered from GetCriteria.
                    data = DataTableFiltering.Filter(data, filterCriteria);
                }
                else if (Question.DatasourceQuestionModel.DataSourceHierarchyGuid != Guid.Empty)
                {
                    // Hierarchical source: the data comes from a nested table held in a column,
                    // named by DataSourceRepeatXPath, of the parent question's data.
                    var parent = Question.HierarchicalDataParent;
                    DataTable parentData = null;
                    DataTable fullData = null;
                    try
                    {
                        // When the parent is iterating its reader, ColumnValue for the repeat
                        // column gives the nested table of the parent's current reader row
                        // directly. Otherwise the parent's own GetData runs.
                        var source = ((TalrarixDataSource)parent.DataSource);
                        if (source.IsDataReaderOpen())
                        {
                            fullData = (DataTable)source.ColumnValue(Question.DatasourceQuestionModel.DataSourceRepeatXPath);
                        }
                        else
                        {
                            //Need to synchronize data on request as they are 
                            //not dependent. eg. Section repeats over two datatables,
                            //when original datatable is requested, section
                            //repeat forces child data to update.
                            if (Question.LayoutRepeatParent != null)
                            {
                                // When this question's layout repeat iterates over the parent, the
                                // parent's repeat row is aligned with the layout row's DataIndex
                                // before the parent's data is read.
                                if (Question.LayoutRepeatParent.RepeatRows.AssociatedQANode.ParentRepeatSource == parent)
                                {
                                    parent.RepeatRowIndex = Question.LayoutRepeatParent.DataIndex;
                                }
                            }
                            //will return repeat placeholder count...
                            //and is only used for distinction between
                            //grid and multi selection
                            var filterOutPlaceholders = true;
                            // A multiple-selection parent that is positioned on a repeat row is
                            // asked for data with placeholders kept, so its rows can be indexed by
                            // RepeatRowIndex below.
                            if (parent.QuestionModel.SelectionType == SelectionType.Multiple &&
                                parent.RepeatRowIndex > -1)
                            {
                                filterOutPlaceholders = false;
                            }

                            var result = source.GetData(filterOutPlaceholders);
                            if (result is SkipDataResult)
                            {
                                // A skip from the parent is passed straight through, with no
                                // caching here.
                                return result;
                            }

                            parentData = ((DataTableDataResult)result).DataTable;
                        }

                        // Filters that were not checked earlier are checked now, after the
                        // parent's data is resolved. The key, the criteria and LastCacheKey are
                        // then rebuilt so the cache is stored under the current filters.
                        if (!Question.CheckedFilters)
                        {
                            Question.CheckFilters(false);
                            dataKeyUnFiltered = NewCacheList();
                            filterCriteria = Question.GetCriteria(dataKeyUnFiltered, null);
                            dataKey = dataKeyUnFiltered;
                            LastCacheKey = dataKey;
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any failure while resolving the parent sets the "unable to fetch"
                        // message and rethrows it wrapped in DatasourceException with the original
                        // as inner exception.
                        Question.LastValidationMessage = invalidString;
                        throw new DatasourceException(invalidString, ex);
                    }

                    if (parentData != null || fullData != null)
                    {
                        if (Question.LastValidationMessage == invalidString)
                        {
                            Question.LastValidationMessage = "";
                        }
                    }

                    // An empty table is returned when the parent table has no rows or lacks the
                    // repeat column. The same happens when a single-selection parent has nothing
                    // selected, or a multiple-selection parent with placeholders has SelectedIndex
                    // -1. Neither cache is updated.
                    if ((parentData != null && (parentData.Rows.Count == 0 || !parentData.Columns.Contains(Question.DatasourceQuestionModel.DataSourceRepeatXPath))) ||
                        ((parent.QuestionModel.SelectionType == SelectionType.Single && parent.SelectedIndex == -1) ||
                        (parent.QuestionModel.SelectionType == SelectionType.Multiple && parent.DatasourceQuestionModel.RepeatPlaceholders.Count > 0 && parent.SelectedIndex == -1)))
                    {
                        //We check the parent has selection against the datatable
                        //rows above, to ensure we check Column presence on Data Refresh
                        return new DataTableDataResult(new DataTable());
                    }

                    // One nested table is used when the parent is single-selection, when this
                    // question is the session's repeat source, or when a multiple-selection parent
                    // has placeholders or a repeat row. Otherwise the nested tables of all parent
                    // rows are merged.
                    if (parent.QuestionModel.SelectionType == SelectionType.Single || Question == Question.WizardFragment.WizardSession.RepeatSource ||
                        (parent.QuestionModel.SelectionType == SelectionType.Multiple && (parent.DatasourceQuestionModel.RepeatPlaceholders.Count > 0 || parent.RepeatRowIndex > -1)))
                    {
                        object dataInstance;
                        //If fullData has been resolved, it means a datasource nexussed
                        //from something expecting a singular instance of datatable.
                        if (fullData != null)
                        {
                            dataInstance = fullData;
                        }
                        else if (parent.QuestionModel.SelectionType == SelectionType.Single || parent.RepeatRowIndex == -1)
                        {
                            // A single-selection parent, or one not positioned on a repeat row, is
                            // read at its SelectedIndex. A positioned multiple-selection parent is
                            // read at RepeatRowIndex.
                            dataInstance = parentData.Rows[parent.SelectedIndex][Question.DatasourceQuestionModel.DataSourceRepeatXPath];
                        }
                        else
                        {
                            dataInstance = parentData.Rows[parent.RepeatRowIndex][Question.DatasourceQuestionModel.DataSourceRepeatXPath];
                        }

                        if (dataInstance != null && dataInstance != DBNull.Value)
                        {
                            // The nested table is copied, so sorting and caching work on this
                            // question's own instance rather than the one stored in the parent's
                            // data.
                            data = ((DataTable)dataInstance).Copy();
                        }
                    }
                    else if (fullData != null)
                    {
                        data = fullData.Copy();
                    }
                    else
                    {
                        // Merge: the first non-null nested table is copied and the rows of later
                        // ones are imported into it. Parent rows holding 2 and 3 nested rows give
                        // 5 rows.
                        foreach (DataRow row in parentData.Rows)
                        {
                            var repeatInstance = row[Question.DatasourceQuestionModel.DataSourceRepeatXPath];
                            if (repeatInstance != null && repeatInstance != DBNull.Value)
                            {
                                if (data == null)
                                {
                                    data = ((DataTable)repeatInstance).Copy();
                                }
                                else
                                {
                                    foreach (DataRow nxtRow in ((DataTable)repeatInstance).Rows)
                                    {
                                        data.ImportRow(nxtRow);
                                    }
                                }
                            }
                        }
                    }

                    //Source data for skip without value
                    DatasourceQuestion sourceQn = Question;
                    // Walks up to the root question of the hierarchy, whose data object defines
                    // the key fields checked below.
                    while (sourceQn != null && sourceQn.HierarchicalDataParent != null)
                    {
                        sourceQn = sourceQn.HierarchicalDataParent;
                    }

                    var dataService = new TalrarixDataService();
                    var fields = dataService.GetKeyFields(sourceQn.DatasourceQuestionModel.DataObjectGuid);

                    //Finally filter the dataobject if it matches the datasource - expected behaviour for a file for example.
                    if (data == null)
                    {
                        // With no nested table found, an empty table stands in so filtering and
                        // sorting still receive a table.
                        data = new DataTable();
                    }

                    // When the criteria lack a required key field, an empty table is used instead
                    // of filtering.
                    if (IsRequiredFieldMissing(filterCriteria, fields))
                    {
                        data = new DataTable();
                    }
                    else
                    {
                        data = DataTableFiltering.Filter(data, filterCriteria);
                    }
                }
                else
                {
                    // Provider source: looks up the configured data service and data object for
                    // the session's business unit and queries through the extension service.
                    var businessUnitGuid = Question.WizardFragment.WizardSession.BusinessUnitGuid;
                    var dataService = new TalrarixDataService();
                    var dataSourceInfo = dataService.GetDataService(Question.DatasourceQuestionModel.DataSourceGuid, businessUnitGuid);
                    var dataObject = dataService.GetDataObject(Question.DatasourceQuestionModel.DataObjectGuid);

                    try
                    {
                        DateTime start = DateTime.UtcNow;

                        var fields = dataService.GetKeyFields(dataObject.DataObjectGuid);

                        // A missing required key field skips the provider call entirely and yields
                        // an empty table.
                        if (IsRequiredFieldMissing(filterCriteria, fields))
                        {
                            data = new DataTable();
                        }
                        else
                        {
                            var datasourceSchema = GetDataSourceSchema(dataSourceInfo);

                            Query queryInfo = new Query
                            {
                                DataObjectQuery = dataObject.Name,
                                ObjectType = dataObject.ObjectType,
                                SelectedSchemaFields = Cybevex.Controller.SchemaFieldController.GetSchemaFields(dataObject.DataObjectGuid)
                            };

                            var propInfo = new DatasourceProperties(businessUnitGuid,
                                Question.WizardFragment.WizardSession.UserGuid,
                                Question.WizardFragment.WizardSession.Workflow != null ? Question.WizardFragment.WizardSession.Workflow.TaskListStateGuid : Guid.Empty,
                                datasourceSchema);

                            var providedDataUsed = false;
                            // Provided data is tried first: custom data on the question wins over
                            // the service's default data. This applies only if the provider
                            // implements IQueryProvidedData.
                            if (Question.IsCustomDataSet || dataSourceInfo.HasDefaultData)
                            {
                                var dataOnlySource = Cybevex.ExtensionService.ExtensionService.GetDatasource(dataSourceInfo.ProviderName, businessUnitGuid) as IQueryProvidedData;
                                if (dataOnlySource != null)
                                {
                                    string providedData = null;
                                    if (Question.IsCustomDataSet)
                                    {
                                        providedData = Question.CustomData;
                                    }
                                    else
                                    {
                                        providedData = Cybevex.Controller.DataServiceController.GetDataServiceDefaultData(dataSourceInfo, BusinessUnitController.GetTenantKey(Question.WizardFragment.WizardSession.BusinessUnitGuid), false);
                                    }

                                    Trace.TraceInformation("Start Provided Data Access - " + Question.QuestionModel.Text);
                                    // AsyncHelper.RunSync blocks this call until the provider's
                                    // asynchronous query completes.
                                    data = AsyncHelper.RunSync(() => dataOnlySource.QueryDataAsync(dataSourceInfo.ConnectionString, providedData, queryInfo, filterCriteria, propInfo));
                                    Trace.TraceInformation("End Provided Data Access");
                                    providedDataUsed = true;
                                }
                            }

                            // Providers without provided-data support, or services without custom
                            // or default data, use the normal GetDataAsync query with
                            // authentication built from the service.
                            if (!providedDataUsed)
                            {
                                Trace.TraceInformation("Start Data Access - " + Question.QuestionModel.Text);
                                var authInfo = DataHelper.CreateAuthObject(dataSourceInfo);

                                data = AsyncHelper.RunSync(() => Cybevex.ExtensionService.ExtensionService.GetDatasource(dataSourceInfo.ProviderName, businessUnitGuid).GetDataAsync(dataSourceInfo.ConnectionString, queryInfo, filterCriteria, authInfo, propInfo));
                                Trace.TraceInformation("End Data Access");
                            }
                        }

                        // Records elapsed seconds with the troubleshooting text. The milliseconds
                        // plus 1 are divided by 1000, so 249 ms is recorded as 0.25.
                        if (Troubleshooting != null)
                            Question.QueryData.Add(new KeyValuePair<double, string>((((DateTime.UtcNow - start).TotalMilliseconds + 1) / 1000.0), Troubleshooting.ToString()));
                    }
                    catch (Cybevex.Extension.ExtensionNotInstalledException e)
                    {
                        // Licensing and installation failures set distinct validation messages,
                        // add a warning to the session naming the question ID, and rethrow as
                        // DatasourceException without an inner exception.
                        if (e.NoLicense)
                        {
                            Trace.TraceError("Extension not licensed - " + e.Message);
                            Question.LastValidationMessage = Question.ExtensionNotLicensedString;
                            Question.WizardFragment.WizardSession.AddMessage(new Message(Question.ExtensionNotLicensedString + " - " + e.Message + " (QID: " + Question.ID + ")", MessageLevel.Warning));
                            throw new DatasourceException(Question.ExtensionNotLicensedString + " - " + e.Message);
                        }

                        Trace.TraceError("Extension not installed - " + e.Message);
                        Question.LastValidationMessage = Question.ExtensionNotInstalledString;
                        Question.WizardFragment.WizardSession.AddMessage(new Message(Question.ExtensionNotInstalledString + " - " + e.Message + " (QID: " + Question.ID + ")", MessageLevel.Warning));
                        throw new DatasourceException(Question.ExtensionNotInstalledString + " - " + e.Message);
                    }
                    catch (Exception ex)
                    {
                        // Any other failure is traced, sets the "unable to fetch" message and is
                        // rethrown wrapped with the original as inner exception.
                        Trace.TraceError("Data Access Error - " + ex.ToString());
                        Question.LastValidationMessage = invalidString;
                        throw new DatasourceException(invalidString, ex);
                    }
                }

                //Perform any additional sorting
                if (!string.IsNullOrEmpty(Question.DatasourceQuestionModel.GroupingField) || Question.DatasourceQuestionModel.SortFields.Count > 0)
                {
                    // Sorting runs only with a grouping field or sort fields, and only when there
                    // are at least two rows.
                    if (data.Rows.Count > 1)
                    {
                        string sortString = "";
                        if (!string.IsNullOrEmpty(Question.DatasourceQuestionModel.GroupingField))
                        {
                            // The grouping field always sorts ascending and comes first. Each sort
                            // field follows with its Direction text, and the trailing comma is
                            // trimmed before use.
                            sortString += "[" + Question.DatasourceQuestionModel.GroupingField + "] ASC,";
                        }

                        foreach (SortField field in Question.DatasourceQuestionModel.SortFields)
                        {
                            sortString += "[" + field.Name + "] " + field.Direction.ToString() + ",";
                        }

                        try
                        {
                            // The sort is applied through the default view of a copy, and rows are
                            // imported into an empty clone in view order. If the sort expression
                            // fails, an error message is added to the session and data keeps its
                            // unsorted order.
                            DataTable origTable = data.Copy();
                            DataTable newTable = data.Clone();
                            origTable.DefaultView.Sort = sortString.TrimEnd(',');
                            foreach (DataRowView rowView in origTable.DefaultView)
                            {
                                newTable.ImportRow(rowView.Row);
                            }
                            data = newTable;
                        }
                        catch
                        {
                            Question.WizardFragment.WizardSession.AddMessage(new Message("Error sorting data source on question: " + Question.QuestionModel.Text, MessageLevel.Error));
                        }
                    }
                }

                // A new full table invalidates the selection-filtered cache. The full table is
                // stored under the final data key, which may have been rebuilt in the hierarchical
                // branch.
                m_FilteredDatasets = new KeyValuePair<List<string>, IDataResult>(null, null);
                m_Datasets = new KeyValuePair<List<string>, IDataResult>(dataKey, new DataTableDataResult(data));
                // Listeners are told the data changed unless a change was already expected when
                // this call began.
                if (!dataDiffExpected)
                    Question.OnValueChanged(new ValueChangedEventArgs(Question.WizardFragment));
            }

            if (onlySelectedValues)
            {
                // Without a selection, a structure-only clone with the same columns and no rows is
                // returned.
                if (!Question.IsSelectionMade)
                {
                    data = data.Clone();
                }
                else
                {
                    //Preset filtering on multi answers, expect user request for rows by index e.g. SelectedIndices.
                    if (Question.QuestionModel.SelectionType == SelectionType.Multiple && Question.SelectedIndices.Count > 0)
                    {
                        DataTable newData = data.Clone();

                        List<string> selIndices = Question.SelectedIndices;
                        for (int i = 0; i < data.Rows.Count; i++)
                        {
                            if (selIndices.Contains(i.ToString()))
                            {
                                newData.Rows.Add(data.Rows[i].ItemArray);
                            }
                        }
                        data = newData;
                    }
                }

                var result = new DataTableDataResult(data);
                // The narrowed result is cached under the filtered key so repeat calls with the
                // same selection return it at the top of this method.
                m_FilteredDatasets = new KeyValuePair<List<string>, IDataResult>(filteredKey, result);

                return result;
            }

            // The full result is returned in a new wrapper over the table held in m_Datasets. Only
            // the selection-filtered result has its own cache entry.
            return new DataTableDataResult(data);
        }

        private string GetDataSourceSchema(DataService dataSourceInfo)
        {
            // The schema text is fetched only for services that declare one, and null is passed to
            // providers otherwise.
            return dataSourceInfo.HasSchema ? DataServiceController.GetDataServiceSchema(dataSourceInfo, false) : null;
        }

        /// <summary>
        /// Any earlier reader is disposed before a new one is made. Inactive questions under 2014
        /// compatibility get an empty reader. Hierarchical, repeater and multiple-selection
        /// questions with selections read the table from GetData. All others query the provider
        /// directly. That direct path bypasses GetData's caches and its grouping and sort step.
        /// </summary>
        private void CreateDataReader()
        {
            if (m_DataReader != null)
            {
                m_DataReader.Dispose();
                m_DataReader = null;
            }

            if (Question.WizardFragment.IsCompatible(Design.CompatibilityLevel.Version2014) && !Question.IsActive)
            {
                //Inactive questions have no edge path to get here. Return empty table to data engine.
                m_DataReader = new DataTable().CreateDataReader();
                return;
            }

            if (Question.DatasourceQuestionModel.DataSourceHierarchyGuid != Guid.Empty || Question.DatasourceQuestionModel.IsQARepeater || (Question.QuestionModel.SelectionType == SelectionType.Multiple && Question.SelectedIndices.Count != 0))
            {
                // A result that is not a table, such as a skip result, becomes an empty reader so
                // iteration ends at once.
                IDataResult dataResult = GetData(true);

                if (dataResult is DataTableDataResult)
                {
                    m_DataReader = ((DataTableDataResult)dataResult).DataTable.CreateDataReader();
                }
                else
                {
                    m_DataReader = new DataTable().CreateDataReader();
                }
            }
            else
            {
                List<string> key = NewCacheList();
                var businessUnitGuid = Question.WizardFragment.WizardSession.BusinessUnitGuid;
                // Filters are checked before GetCriteria so the criteria reflect current answers.
                // The cache key filled here is not stored anywhere.
                Question.CheckFilters(false);
                var criteria = Question.GetCriteria(key, null);
                var dataService = new TalrarixDataService();
                var dataSourceInfo = dataService.GetDataService(Question.DatasourceQuestionModel.DataSourceGuid, businessUnitGuid);
                var dataObject = dataService.GetDataObject(Question.DatasourceQuestionModel.DataObjectGuid);
                var datasourceSchema = GetDataSourceSchema(dataSourceInfo);

                // Same provided-data preference as in GetData: the custom data set first, then the
                // service's default data, but only for IQueryProvidedData providers. The returned
                // table is exposed through CreateDataReader.
                if (Question.IsCustomDataSet || dataSourceInfo.HasDefaultData)
                {
                    var dataOnlySource = Cybevex.ExtensionService.ExtensionService.GetDatasource(dataSourceInfo.ProviderName, businessUnitGuid) as IQueryProvidedData;
                    if (dataOnlySource != null)
                    {
                        string providedData = null;
                        if (Question.IsCustomDataSet)
                        {
                            providedData = Question.CustomData;
                        }
                        else
                        {
                            providedData = Cybevex.Controller.DataServiceController.GetDataServiceDefaultData(dataSourceInfo, BusinessUnitController.GetTenantKey(Question.WizardFragment.WizardSession.BusinessUnitGuid), false);
                        }

                        Query queryInfo = new Query
                        {
                            DataObjectQuery = dataObject.Name,
                            ObjectType = dataObject.ObjectType,
                            SelectedSchemaFields = Cybevex.Controller.SchemaFieldController.GetSchemaFields(dataObject.DataObjectGuid)
                        };

                        var propInfo = new DatasourceProperties(businessUnitGuid,
                            Question.WizardFragment.WizardSession.UserGuid,
                            Question.WizardFragment.WizardSession.Workflow != null ? Question.WizardFragment.WizardSession.Workflow.TaskListStateGuid : Guid.Empty,
                            datasourceSchema);

                        var dt = AsyncHelper.RunSync(() => dataOnlySource.QueryDataAsync(dataSourceInfo.ConnectionString, providedData, queryInfo, criteria, propInfo));
                        m_DataReader = dt.CreateDataReader();
                        return;
                    }
                }

                {
                    Query queryInfo = new Query
                    {
                        DataObjectQuery = dataObject.Name,
                        ObjectType = dataObject.ObjectType,
                        SelectedSchemaFields = Cybevex.Controller.SchemaFieldController.GetSchemaFields(dataObject.DataObjectGuid)
                    };

                    var dataSourceAuth = DataHelper.CreateAuthObject(dataSourceInfo);
                    var propInfo = new DatasourceProperties(businessUnitGuid,
                            Question.WizardFragment.WizardSession.UserGuid,
                            Question.WizardFragment.WizardSession.Workflow != null ? Question.WizardFragment.WizardSession.Workflow.TaskListStateGuid : Guid.Empty,
                            datasourceSchema);

                    // Otherwise the provider supplies its own reader from GetDataReaderAsync,
                    // blocking until it is returned.
                    m_DataReader = AsyncHelper.RunSync(() => Cybevex.ExtensionService.ExtensionService.GetDatasource(dataSourceInfo.ProviderName, businessUnitGuid).GetDataReaderAsync(dataSourceInfo.ConnectionString, queryInfo, criteria, dataSourceAuth, propInfo));
                }
            }
        }

        /// <summary>
        /// Disposes the reader so lookups fall back to the base class, then calls
        /// RefreshStaticData.
        /// </summary>
        public override void DataReaderClose()
        {
            if (m_DataReader != null)
            {
                m_DataReader.Dispose();
                m_DataReader = null;
            }

            RefreshStaticData();
        }

        /// <summary>
        /// The reader is created first. SelectedIndex is then set to -1 without raising events, so
        /// the first DataReaderMoveNext brings it to 0, matching the first reader row.
        /// </summary>
        public override void DataReaderOpen()
        {
            CreateDataReader();
            Question.SetSelectedIndexNoEvents(-1);
        }

        /// <summary>
        /// SelectedIndex is incremented after every Read, including the final one that returns
        /// false. After iterating 3 rows and one failed read, it is 3.
        /// </summary>
        public override bool DataReaderMoveNext()
        {
            if (m_DataReader != null)
            {
                bool value = m_DataReader.Read();
                Question.SelectedIndex++;

                return value;
            }

            return false;
        }

        /// <summary>
        /// Checks whether the given data fits the provider's schema for this data object.
        /// Hierarchical and repeater questions, and providers without IQueryProvidedData, always
        /// report false.
        /// </summary>
        public override bool SchemaMatches(string data)
        {
            //Not valid for these types of source
            if (Question.DatasourceQuestionModel.DataSourceHierarchyGuid != Guid.Empty || Question.DatasourceQuestionModel.IsQARepeater)
                return false;

            TalrarixDataService dataService = new TalrarixDataService();
            DataService dataSource = dataService.GetDataService(Question.DatasourceQuestionModel.DataSourceGuid, Question.WizardFragment.WizardSession.BusinessUnitGuid);

            var source = Cybevex.ExtensionService.ExtensionService.GetDatasource(dataSource.ProviderName, Question.WizardFragment.WizardSession.BusinessUnitGuid);
            var provSource = source as IQueryProvidedData;

            if (provSource == null)
                return false;

            var obj = dataService.GetDataObject(Question.DatasourceQuestionModel.DataObjectGuid);
            var propInfo = new DatasourceProperties(Question.WizardFragment.WizardSession.BusinessUnitGuid,
                Question.WizardFragment.WizardSession.UserGuid,
                Question.WizardFragment.WizardSession.Workflow != null ? Question.WizardFragment.WizardSession.Workflow.TaskListStateGuid : Guid.Empty,
                GetDataSourceSchema(dataSource));

            return (provSource.SchemaMatches(dataSource.ConnectionString, data, obj.Name, propInfo));
        }

        public override void SetDataFromAnswerFile(string csvData)
        {
        }

        /// <summary>
        /// Always false; the data cached in GetData is not reported through this method.
        /// </summary>
        public override bool HasCache()
        {
            return false;
        }

        /// <summary>
        /// Child questions in GetData's hierarchical branch use this to decide between reading the
        /// parent's current reader row and calling the parent's GetData.
        /// </summary>
        public override bool IsDataReaderOpen()
        {
            return m_DataReader != null;
        }

        /// <summary>
        /// CloneInternal copies the base class's state into the new instance. m_DataReader is
        /// private to this class and starts null there, so the clone begins with no open reader.
        /// </summary>
        public override IDataSource Clone()
        {
            TalrarixDataSource obj = new TalrarixDataSource();
            this.CloneInternal(obj);
            return obj;
        }
    }
}
