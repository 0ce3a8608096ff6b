/*
 * Loads and shapes the rows shown for a data source question. LoadData rebuilds the question's
 * user filters from the key field values, fetches the data, keeps and relabels only the configured
 * display columns, then works out the selected rows for single or multiple selection and whether
 * the view must reset its selection. Inputs come from GetKeyFieldValues and
 * GetCurrentSelectedIndex, which subclasses may override and which otherwise return
 * CurrentKeyFields and CurrentSelectedIndex, so those must be set before Init. A failure while
 * fetching or shaping is passed to SetErrorMessage and ends the load early.
 */
using Talrarix.ViewModel;
using Cybevex.Common;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using Cybevex.ViewModel.Core.Resources;
using Microsoft.Practices.ServiceLocation;
using System;
using System.Collections.Generic;
using System.Linq;
using DatasourceQuestion = Cybevex.QAWizard.DatasourceQuestion;

namespace Cybevex.ViewModel.Core
{
    public class DataSearchQuestionViewModel : QuestionViewModel<DatasourceQuestion>
    {
        #region Public Properties

        /// <summary>
        /// The base versions report no cache warning, no offline message and no offline label;
        /// subclasses may override them.
        /// </summary>
        public virtual string CacheWarningMessage
        {
            get { return null;  }
        }

        public virtual string OfflineMessage
        {
            get { return null;  }
        }

        public virtual bool DisplayOfflineLabel
        {
            get
            {
                return false;
            }
        }

        public bool IsMultipleSelect { get; set; }
        public List<string> SelectedIndices { get; set; }
        public bool IsAllSelected { get; set; }
        public bool IsResettingSelection { get; set; }
        public string ResetSelectionValue { get; set; }
        public bool IsScrollToView { get; set; }
        public IDataResult Results { get; set; }
        public string SelectionField { get; set; }
        public string CurrentSelectedIndex { get; set; }
        public List<KeyFieldValue> CurrentKeyFields { get; set; }

        #endregion

        public DataSearchQuestionViewModel(DatasourceQuestion model) : base(model)
        { }

        public virtual List<KeyFieldValue> GetKeyFieldValues()
        {
            return CurrentKeyFields;
        }

        public virtual string GetCurrentSelectedIndex()
        {
            return CurrentSelectedIndex;
        }

        /// <summary>
        /// Clears select-all only for a list holding exactly one "None" or "-1" entry; any other
        /// list, including an empty one, sets IsAllSelected. E.g. ["-1"] gives false, while ["2"]
        /// or [] gives true.
        /// </summary>
        private void SetChkAllBox(List<string> selectedIndices)
        {
            if (selectedIndices.Count == 1)
            {
                if (selectedIndices[0] == "None" || selectedIndices[0] == "-1")
                {
                    IsAllSelected = false;
                    return;
                }
            }

            IsAllSelected = true;
        }

        public virtual void Init()
        {
            LoadData();
        }

        public void LoadData()
        {
            List<DisplayField> displayFields;
            List<KeyField> keyFields;
            bool isFound;
            IDataResult results = null;
            bool keyFieldChanged = false;

            IDataService dataService = ServiceLocator.Current.GetInstance<IDataService>();
            // Read before SelectedIndices is reset because the stored selection is restored later
            // when the filters are unchanged.
            string valueToUse = GetCurrentSelectedIndex();
            SelectedIndices = new List<string>();
            Question.CheckFilters(true);

            keyFields = dataService.GetRequiredKeyFields(Question.DatasourceQuestionModel.DataObjectGuid);

            // The previous filters are kept to detect changed key values; any change later makes
            // the question recompute its default answer.
            var currentFilters = Question.UserFilters;

            // Init the user filters for this search
            Question.UserFilters = new List<UserFilter>();
            foreach (KeyFieldValue keyValue in GetKeyFieldValues())
            {
                var filter = currentFilters.FirstOrDefault(uf => uf.Id == keyValue.Id);
                // An emptied key field that had a filter value counts as a change but adds no
                // filter. A non-empty value becomes a filter named after the required key field
                // with the same id, and counts as a change when new or different; First throws if
                // no required key field has that id.
                if (keyValue.Value == string.Empty && filter != null && filter.Value != null)
                {
                    keyFieldChanged = true;
                }
                else if (keyValue.Value != string.Empty)
                {
                    UserFilter userFilter = new UserFilter();
                    userFilter.Id = keyValue.Id;
                    userFilter.FieldName = keyFields.First(kf => kf.KeyFieldId == keyValue.Id).Name;
                    userFilter.Value = keyValue.Value;
                    Question.UserFilters.Add(userFilter);

                    if (filter == null || userFilter.Value != filter.Value)
                    {
                        keyFieldChanged = true;
                    }
                }
            }

            IsMultipleSelect = (Question.QuestionModel.SelectionType == SelectionType.Multiple);


            try
            {
                results = Question.DataSource.GetData(false).Copy();

                List<DisplayField> requiredFields = new List<DisplayField>();

                // A failure to read the data object's display fields is ignored and leaves an
                // empty list.
                try
                {
                    requiredFields = dataService.GetDisplayFields(Question.DatasourceQuestionModel.DataObjectGuid);
                }
                catch { }

                // Question-level display fields keep their order; each is swapped for the data
                // object's field of the same name when one exists, otherwise kept as is. Without
                // question fields the data object's own fields are used.
                if (Question.DatasourceQuestionModel.DisplayFields != null && Question.DatasourceQuestionModel.DisplayFields.Count > 0)
                {
                    displayFields = new List<DisplayField>();
                    foreach (DisplayField questionField in Question.DatasourceQuestionModel.DisplayFields)
                    {
                        isFound = false;
                        foreach (DisplayField df in requiredFields)
                        {
                            if (questionField.Name == df.Name)
                            {
                                displayFields.Add(df);
                                isFound = true;
                                break;
                            }
                        }
                        if (!isFound)
                        {
                            displayFields.Add(questionField);
                        }
                    }
                }
                else
                {
                    displayFields = requiredFields;
                }

                if (displayFields.Count > 0)
                {
                    // Walks columns from last to first so RemoveColumn(i) does not shift columns
                    // still to be visited. Columns without a matching display field are dropped;
                    // with no display fields at all, every column is kept.
                    for (int i = results.Columns.Count - 1; i >= 0; i--)
                    {
                        isFound = false;
                        foreach (DisplayField dataField in displayFields)
                        {
                            if (results.Columns[i].ColumnName == dataField.Name)
                            {
                                isFound = true;

                                // Reserved underscore names get localized labels; any other
                                // non-empty display name is used with "Unique Field" replaced by
                                // its localized text.
                                switch (dataField.DisplayName)
                                {
                                    case "_Username":
                                        results.Columns[i].DisplayName = Strings.Username;
                                        break;
                                    case "_Completed":
                                        results.Columns[i].DisplayName = Strings.Completed;
                                        break;
                                    case "_Completion_Time_UTC":
                                        results.Columns[i].DisplayName = Strings.CompletionDate;
                                        break;
                                    case "_CurrentState":
                                        results.Columns[i].DisplayName = Strings.CurrentState;
                                        break;
                                    case "_WorkflowInProgress":
                                        results.Columns[i].DisplayName = Strings.WorkflowInProgress;
                                        break;
                                    case "_RunID":
                                        results.Columns[i].DisplayName = Strings.RunId;
                                        break;
                                    default:
                                        if (!string.IsNullOrEmpty(dataField.DisplayName))
                                        {
                                            results.Columns[i].DisplayName = dataField.DisplayName.Replace("Unique Field", Strings.UniqueField);
                                        }
                                        break;
                                }

                                // A column title overrides any label set above and is also written
                                // back into the display field.
                                if (!string.IsNullOrEmpty(dataField.ColumnTitle))
                                {
                                    results.Columns[i].DisplayName = dataField.ColumnTitle;
                                    dataField.DisplayName = dataField.ColumnTitle;
                                }

                                break;
                            }
                        }
                        if (!isFound)
                        {
                            results.RemoveColumn(i);
                        }
                    }
                }

                SelectedIndices = new List<string>();
                // Multiple selection with unchanged filters restores the comma-separated stored
                // selection, e.g. "0,3" gives ["0","3"]; after a filter change the question's own
                // SelectedIndices list is used. Single selection starts empty and is filled below.
                if (Question.QuestionModel.SelectionType == SelectionType.Multiple && !keyFieldChanged)
                {
                    if (!string.IsNullOrEmpty(valueToUse))
                    {
                        SelectedIndices = valueToUse.Split(',').ToList();
                    }
                }
                else if (Question.QuestionModel.SelectionType == SelectionType.Multiple)
                {
                    SelectedIndices = Question.SelectedIndices;
                }

                results.ReorderColumns(displayFields);
                Results = results;
            }
            catch (Exception ex)
            {
                SetErrorMessage(ex);
                return;
            }

            // Single selection keeps the question's index after a filter change, otherwise the
            // stored index, but only when it is within range: with 5 rows index 4 is kept and 5 is
            // dropped. Without a filter change the view is also told to reset to the kept index.
            if (results.Count > 0)
            {
                if (Question.QuestionModel.SelectionType == SelectionType.Single)
                {
                    if (keyFieldChanged)
                    {
                        if (results.Count - 1 >= Convert.ToInt32(Question.SelectedIndex))
                        {
                            SelectedIndices.Add(Question.SelectedIndex.ToString());
                        }
                    }
                    else
                    {
                        if (results.Count - 1 >= Convert.ToInt32(valueToUse))
                        {
                            SelectedIndices.Add(valueToUse);
                        }

                        IsResettingSelection = true;
                        ResetSelectionValue = string.Join(",", SelectedIndices);
                    }
                }
                else if (Question.QuestionModel.SelectionType == SelectionType.Multiple)
                {
                    SetChkAllBox(SelectedIndices);
                }

                IsScrollToView = true;
            }
            else
            {
                // No rows leaves the selection untouched and records the empty-table message as
                // the data error.
                m_DataError = Strings.EmptyTable;
            }

            if (keyFieldChanged)
            {
                // After a filter change the question recomputes its default answer, and the view
                // resets to the new single index, or to the sole selected index when multiple
                // selection holds exactly one integer entry.
                Question.CheckAndSetDefaultValue(true);
                if (Question.QuestionModel.SelectionType == SelectionType.Multiple && results.Count > 0)
                {
                    SetChkAllBox(Question.SelectedIndices);
                }

                IsResettingSelection = true;
                if (Question.QuestionModel.SelectionType == SelectionType.Single)
                {
                    ResetSelectionValue = Question.SelectedIndex.ToString();
                }
                else if (Question.SelectedIndices.Count == 1 && Functions.IsInt(Question.SelectedIndices[0]))
                {
                    ResetSelectionValue = Question.SelectedIndices[0];
                }
            }

            // Raised once here because Results is a plain auto-property; the error path returns
            // earlier and skips it.
            RaisePropertyChanged("Results");
        }
    }
}
