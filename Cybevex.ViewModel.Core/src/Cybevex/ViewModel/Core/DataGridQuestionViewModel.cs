/*
 * Loads and shapes the rows of a datasource question for a grid. LoadData runs from the
 * constructor through the virtual Init. It reads the question's data, merges the configured
 * display fields with those the data service reports, and fills formula columns row by row. It
 * then removes, relabels and reorders columns to match the display fields and publishes the result
 * as Results, with a trimmed copy placed in Data for certain data object types on dashboard
 * projects. Selection state is rebuilt from the question, and any failure during loading becomes
 * the error message instead of being thrown.
 */
using System;
using System.Collections.Generic;
using Cybevex.QAWizard;
using Cybevex.Model;
using Microsoft.Practices.ServiceLocation;
using IDataService = Cybevex.QAWizard.Design.IDataService;
using Cybevex.Common;

namespace Cybevex.ViewModel.Core
{
    public class DataGridQuestionViewModel : QuestionViewModel<DatasourceQuestion>
    {
        public bool IsMultipleSelect { get; set; }
        public List<string> SelectedIndices { get; set; }
        public bool IsAllSelected { get; set; }
        public bool IsResettingSelection { get; set; }
        public string ResetSelectionValue { get; set; }
        public IDataResult Results { get; set; }
        public IDataResult Data { get; set; }
        public string SelectionField { get; set; }
        /// <summary>
        /// The [NEW_LINE] markers in the stored error text are replaced with " - " so the message
        /// reads as one line before it is sanitized. With no error the result is an empty string.
        /// </summary>
        public override string HtmlErrorMessage {
            get
            {
                if (!string.IsNullOrEmpty(m_DataError))
                    return HtmlParsing.Sanitize(m_DataError.Replace(@"[NEW_LINE]", " - "));
                else
                    return "";
            }
        }

        public virtual string CacheWarningMessage { get; }
        public virtual string OfflineMessage { get; }

        /// <summary>
        /// The base class never shows the offline label. Derived view models can override it along
        /// with the two message properties.
        /// </summary>
        public virtual bool DisplayOfflineLabel
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Init is virtual and called here, so an override runs before any derived constructor body
        /// has executed.
        /// </summary>
        public DataGridQuestionViewModel(DatasourceQuestion model)
            : base(model)
        {
            Init();
        }

        /// <summary>
        /// The base returns no index. In LoadData's single-selection check, Convert.ToInt32 turns
        /// null into 0, so that check passes whenever Results has rows.
        /// </summary>
        public virtual string GetCurrentSelectedIndex()
        {
            return null;
        }

        /// <summary>
        /// A single entry of "None" or "-1" clears the select-all flag. Any other single entry sets
        /// it, and so does any other count, including zero.
        /// </summary>
        private void SetChkAllBox(List<string> selectedIndices)
        {
            if (selectedIndices.Count == 1)
            {
                if (selectedIndices[0] == "None" || selectedIndices[0] == "-1")
                    IsAllSelected = false;
                else
                    IsAllSelected = true;
            }
            else
                IsAllSelected = true;
        }

        public virtual void Init()
        {
            LoadData();
        }

        public void LoadData()
        {
            IDataService dataService = ServiceLocator.Current.GetInstance<IDataService>();
            string currentSelectedIndex = GetCurrentSelectedIndex();

            // Reset before the try, so a failed load leaves an empty list instead of indices from
            // an earlier load.
            SelectedIndices = new List<string>();
            Question.CheckFilters(true);

            IsMultipleSelect = Question.QuestionModel.SelectionType == Cybevex.Model.SelectionType.Multiple;

            try
            {
                IDataResult processedData = Question.DataSource.GetData(false).Copy();
                List<DisplayField> displayFields;
                List<DisplayField> possibleFields = new List<DisplayField>();
                try
                {
                    // Any exception from the data service is swallowed. possibleFields then stays
                    // empty and loading carries on with only the configured fields.
                    possibleFields = dataService.GetDisplayFields(Question.DatasourceQuestionModel.DataObjectGuid);
                }
                catch { } //gracefully fail if view not faound etc

                // Configured fields keep their order. Each one is matched by Name against the
                // reported fields. A matching reported field takes over the configured sorting,
                // title, link and dropdown settings and is used in its place. A configured field
                // with no match is used as it is. Without configured fields, every reported field
                // is shown.
                if (Question.DatasourceQuestionModel.DisplayFields != null &&
                    Question.DatasourceQuestionModel.DisplayFields.Count > 0)
                {
                    displayFields = new List<DisplayField>();
                    foreach (DisplayField fld in Question.DatasourceQuestionModel.DisplayFields)
                    {
                        var found = false;
                        foreach (DisplayField possible in possibleFields)
                        {
                            if (fld.Name == possible.Name)
                            {
                                possible.Sortable = fld.Sortable;
                                possible.ColumnTitle = fld.ColumnTitle;
                                possible.Link = fld.Link;
                                possible.OperationsDropdown = fld.OperationsDropdown;
                                displayFields.Add(possible);
                                found = true;
                                break;
                            }
                        }

                        if (!found)
                        {
                            displayFields.Add(fld);
                        }
                    }
                }
                else
                {
                    displayFields = possibleFields;
                }

                // With no display fields at all, the formula, dashboard and column-filtering steps
                // are skipped and the data keeps all its columns.
                if (displayFields.Count > 0)
                {
                    // Add any calc fields that are not part of the database
                    List<string> calcFields = new List<string>();
                    List<string> calcFormulas = new List<string>();
                    for (int i = 0; i < displayFields.Count; i++)
                    {
                        // A field with a formula gets a new column in processedData and is
                        // recorded with its formula. It also switches the question into per-row
                        // formula resolution.
                        if (!string.IsNullOrEmpty(displayFields[i].Formula))
                        {
                            processedData.AddColumn(displayFields[i].Name);
                            calcFields.Add(displayFields[i].Name);
                            calcFormulas.Add(displayFields[i].Formula);
                            Question.IsResolvingPerRowFormula = true;
                        }
                    }

                    AnswerExpressionBuilder eb = new AnswerExpressionBuilder();
                    // Each row in turn becomes the question's selected row, so formulas resolve
                    // against that row, and the result is written into the row's calculated
                    // column. The row count comes from the data source, not from processedData.
                    if (Question.IsResolvingPerRowFormula)
                    {
                        int currentSelectedIndexI = Question.SelectedIndex;
                        try
                        {
                            int i2 = Question.DataSource.RowCount(false);
                            for (int i = 0; i < i2; i++)
                            {
                                Question.SelectedIndex = i;
                                IDataRow row = processedData[Question.SelectedIndex];
                                int idx = 0;
                                foreach (string fld in calcFields)
                                {
                                    string formula = calcFormulas[idx];
                                    // TrimStart removes every leading '=', so "=A+B" and "==A+B"
                                    // both resolve as "A+B".
                                    if (formula.StartsWith("=", StringComparison.Ordinal))
                                        formula = formula.TrimStart('=');
                                    eb.Reset();
                                    row[fld] = eb.ResolveFormula(formula, Question.WizardFragment, null, Question.LayoutRepeatParent, row, false, false);
                                    idx++;
                                }
                            }
                        }
                        finally
                        {
                            // This runs even if a formula throws. It closes the data reader,
                            // switches off per-row mode and restores the selected index saved
                            // before the loop, so the question is not left on the last row.
                            Question.DataSource.DataReaderClose();
                            Question.IsResolvingPerRowFormula = false;
                            Question.SelectedIndex = currentSelectedIndexI;
                        }
                    }

                    // ToUpper makes the Guid text match the upper-case constants below.
                    string dataObjectType = Question.DatasourceQuestionModel.DataObjectTypeGuid.ToString().ToUpper();
                    // This applies only to dashboard projects and the listed data object types.
                    // Data receives a separate copy, taken after the formula columns were added,
                    // that keeps a fixed set of columns: the first group for every listed type,
                    // the others only for the type each is tied to. For any other project or type,
                    // Data is not assigned here.
                    if(Question.WizardFragment.WizardSession.WizardModel.TypeId == ProjectType.Dashboard)
                    {
                        switch (dataObjectType)
                        {
                            case "99C4B42D-E500-4C01-916D-A7428AAB2AB8":
                            case "25DDE218-5E04-4BDE-B7DB-62C892DD6489":
                            case "6A6E88E3-473B-41B4-B259-2CC3621EF602":
                            case "8C248311-8F3E-46AF-99FE-F54DADB4D88E":
                            case "96EF08A2-9876-4F6B-B523-A0AD7EE8CE15":
                            case "AA323C07-4458-4F80-97FE-D5DF583BC681":
                            case "B71E5A69-211B-4BED-B0C3-24AF01F4C783":
                            case "312228FA-6C99-421E-BC89-C86E0E72FCB3":
                                IDataResult dataCopy = processedData.Copy();
                                // Columns are walked from the last index down, so removing one
                                // does not shift the columns still to be visited.
                                for (int i = dataCopy.Columns.Count - 1; i >= 0; i--)
                                {
                                    bool foundCol = false;
                                    switch (dataCopy.Columns[i].ColumnName.ToUpper())
                                    {
                                        case "ASSIGNEDTYPE":
                                        case "LOCKEDBYUSER":
                                        case "TASKLISTSTATEID":
                                        case "ALLOWUNLOCK":
                                        case "ALLOWREASSIGN":
                                        case "ALLOWCANCELLATION":
                                        case "PROJECTGROUPGUID":
                                        case "ASSIGNEDGUID":
                                        case "ANSWERFILEID":
                                            foundCol = true;
                                            break;
                                        case "DISPLAYNAME":
                                        case "DOCUMENTID":
                                        case "EXTENSION":
                                        case "JOBID":
                                            foundCol = dataObjectType == "99C4B42D-E500-4C01-916D-A7428AAB2AB8";
                                            break;
                                        case "LOGGUID":
                                            foundCol = dataObjectType == "25DDE218-5E04-4BDE-B7DB-62C892DD6489";
                                            break;
                                        case "ANSWERFILEGUID":
                                            foundCol = dataObjectType == "8C248311-8F3E-46AF-99FE-F54DADB4D88E"
                                                || dataObjectType == "6A6E88E3-473B-41B4-B259-2CC3621EF602"
                                                || dataObjectType == "96EF08A2-9876-4F6B-B523-A0AD7EE8CE15";
                                            break;
                                        case "TASKLISTID":
                                            foundCol = dataObjectType == "312228FA-6C99-421E-BC89-C86E0E72FCB3";
                                            break;
                                    }
                                    if (!foundCol)
                                    {
                                        dataCopy.RemoveColumn(i);
                                    }
                                }
                                Data = dataCopy;
                                break;

                            default:
                                break;
                        }
                    }

                    // The same backward walk runs on processedData. A column survives only if a
                    // display field has the same name, and it takes that field's display name,
                    // sorting, link and dropdown settings.
                    for (int i = processedData.Columns.Count - 1; i >= 0; i--)
                    {
                        var foundCol = false;
                        foreach (DisplayField fld in displayFields)
                        {
                            if (processedData.Columns[i].ColumnName == fld.Name)
                            {
                                foundCol = true;

                                // The underscore-prefixed display names listed here are replaced
                                // by localized resource text. Otherwise a set display name is used
                                // with "Unique Field" localized. A set column title wins over both
                                // and is also written back into the field's DisplayName.
                                switch (fld.DisplayName)
                                {
                                    case "_Username":
                                        processedData.Columns[i].DisplayName = Resources.Strings.Username;
                                        break;
                                    case "_Completed":
                                        processedData.Columns[i].DisplayName = Resources.Strings.Completed;
                                        break;
                                    case "_Completion_Time_UTC":
                                        processedData.Columns[i].DisplayName = Resources.Strings.CompletionDate;
                                        break;
                                    case "_CurrentState":
                                        processedData.Columns[i].DisplayName = Resources.Strings.CurrentState;
                                        break;
                                    case "_WorkflowInProgress":
                                        processedData.Columns[i].DisplayName = Resources.Strings.WorkflowInProgress;
                                        break;
                                    case "_RunID":
                                        processedData.Columns[i].DisplayName = Resources.Strings.RunId;
                                        break;
                                    default:
                                        if (!string.IsNullOrEmpty(fld.DisplayName))
                                        {
                                            processedData.Columns[i].DisplayName = fld.DisplayName.Replace("Unique Field", Resources.Strings.UniqueField);
                                        }
                                        if (!string.IsNullOrEmpty(fld.ColumnTitle))
                                        {
                                            processedData.Columns[i].DisplayName = fld.ColumnTitle;
                                            fld.DisplayName = fld.ColumnTitle;
                                        }
                                        break;                                        
                                }
                                processedData.Columns[i].Sortable = fld.Sortable;
                                processedData.Columns[i].Link = fld.Link;
                                processedData.Columns[i].OperationsDropdown = fld.OperationsDropdown;
                                break;
                            }
                        }

                        if (!foundCol)
                        {
                            processedData.RemoveColumn(i);
                        }
                    }
                }

                SelectedIndices = new List<string>();
                // Single selection starts from an empty list. Multiple selection takes the
                // question's SelectedIndices.
                if (Question.QuestionModel.SelectionType == Cybevex.Model.SelectionType.Multiple)
                {
                    SelectedIndices = Question.SelectedIndices;
                }

                // Columns are put into display-field order before the result is published as
                // Results.
                processedData.ReorderColumns(displayFields);
                Results = processedData;
            }
            catch (Exception ex)
            {
                // On any failure the error is recorded, Results keeps its previous value and no
                // Results change is raised.
                SetErrorMessage(ex);
               return;
            }
            
            if(Results.Count > 0)
            {
                if (Question.QuestionModel.SelectionType == Cybevex.Model.SelectionType.Single)
                {
                    // For example, with five rows the index "3" is in range (4 >= 3) and is added,
                    // while "7" is not. The index text must parse as an integer, or
                    // Convert.ToInt32 throws here, outside the try.
                    if(Results.Count - 1 >= Convert.ToInt32(currentSelectedIndex))
                        SelectedIndices.Add(currentSelectedIndex);
                }
                else if (Question.QuestionModel.SelectionType == Cybevex.Model.SelectionType.Multiple)
                {
                    // For multiple selection, the state of the select-all box is derived from the
                    // indices taken from the question.
                    SetChkAllBox(SelectedIndices);
                }
            }
            
            RaisePropertyChanged("Results");
        }
    }
}
