/*
 * Shows a datasource question as a dropdown or list, with single or multiple selection. The
 * constructor runs Init, which sets the display-mode flags and the upload or clear option. For a
 * multi-select dropdown, Init also builds DisplayText, and reading Data there fills it. The
 * constructor then copies Data into SelectData. FillData builds ListItems whose Values are row
 * indices, adding a blank "-1" entry first for single selection, and marks the stored selection.
 * For non-single selection it then attaches the question to each item, so that later changes to
 * Selected write back to the question. DisplayText names up to four selected items and otherwise
 * shows a count.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Cybevex.Model;
using Cybevex.QAWizard.Design;
using Microsoft.Practices.ServiceLocation;

namespace Cybevex.ViewModel.Core
{
    public class DataListQuestionViewModel : QuestionViewModel<Cybevex.QAWizard.DatasourceQuestion>
    {
        /// <summary>
        /// The most selected item names DisplayText lists before it switches to a count.
        /// </summary>
        const int NUMBERDISPAYED = 4;
        bool m_IsMultipleSelectList;//Controlled by DisplayType
        bool m_IsSingleSelectDropdown;//Controlled by SelectionType
        bool m_IsMultipleSelectDropdown;//Controlled by DisplayType
        bool m_ShowClear;
        bool m_ShowUpload;
        string m_DisplayText;
        List<ListItem> m_Data;

        public List<SelectListItem> SelectData { get; set; }

        /// <summary>
        /// Starts at "0", meaning the top of the list.
        /// </summary>
        public string ScrollPosition { get; set; } = "0";

        public string DisplayText
        {
            get { return m_DisplayText; }
            set
            {
                if (m_DisplayText != value)
                {
                    m_DisplayText = value;
                    RaisePropertyChanged("DisplayText");
                }
            }
        }

        public virtual string CacheWarningMessage { get; }
        public virtual string OfflineMessage { get; }
        public virtual bool DisplayOfflineLabel
        {
            get { return false; }
        }

        /// <summary>
        /// Reading Data here can trigger FillData. An empty list, or one with nothing selected,
        /// gives an empty DisplayText.
        /// </summary>
        protected void SetDisplayText()
        {
            string displayText = string.Empty;
            int rowsSelected = 0;
            // Handle the display text - one, number or a couple
            if (Data.Count > 0)
            {
                foreach (ListItem item in Data)
                {
                    if (item.Selected)
                    {
                        rowsSelected++;
                        // The first selected item sets the text, the second to fourth are appended
                        // after ", ", and from the fifth on the text becomes a count. For example,
                        // A, B and C give "A, B, C", while six selections give NumberSelected
                        // formatted with 6. Once the count exceeds four, every later selection
                        // also takes this branch, so the count stays current.
                        if (rowsSelected > NUMBERDISPAYED)
                        {
                            displayText = string.Format(Resources.Strings.NumberSelected, rowsSelected);
                        }
                        else if (rowsSelected == 1)
                        {
                            displayText = item.Text;
                        }
                        else if (rowsSelected <= NUMBERDISPAYED)
                        {
                            displayText = displayText + ", " + item.Text;
                        }
                    }
                }
            }

            DisplayText = displayText;
        }

        public bool IsMultipleSelectList
        {
            get { return m_IsMultipleSelectList; }
            set
            {
                if (m_IsMultipleSelectList != value)
                {
                    m_IsMultipleSelectList = value;
                    RaisePropertyChanged("IsMultipleSelectList");
                }
            }
        }

        public bool IsSingleSelectDropdown
        {
            get { return m_IsSingleSelectDropdown; }
            set
            {
                if (m_IsSingleSelectDropdown != value)
                {
                    m_IsSingleSelectDropdown = value;
                    RaisePropertyChanged("IsSingleSelectDropdown");
                }
            }
        }

        public bool IsMultipleSelectDropdown
        {
            get { return m_IsMultipleSelectDropdown; }
            set
            {
                if (m_IsMultipleSelectDropdown != value)
                {
                    m_IsMultipleSelectDropdown = value;
                    RaisePropertyChanged("IsMultipleSelectDropdown");
                }
            }
        }

        public bool ShowClear
        {
            get { return m_ShowClear; }
            set
            {
                if (m_ShowClear != value)
                {
                    m_ShowClear = value;
                    RaisePropertyChanged("ShowClear");
                }
            }
        }

        public bool ShowUpload
        {
            get { return m_ShowUpload; }
            set
            {
                if (m_ShowUpload != value)
                {
                    m_ShowUpload = value;
                    RaisePropertyChanged("ShowUpload");
                }
            }
        }
        public bool Editable
        {
            get { return IsEditable(); }
        }

        public List<ListItem> Data
        {
            get
            {
                if (m_Data == null)
                {
                    FillData();
                }

                return m_Data;
            }
            set
            {
                m_Data = value;
                RaisePropertyChanged("Data");
            }
        }

        public DataListQuestionViewModel(Cybevex.QAWizard.DatasourceQuestion model)
            : base(model)
        {
            Init();
            // Init has normally filled Data already. If not, the getter fills it here. SelectData
            // copies its text, value and selection.
            SelectData = Data.Select(item => new SelectListItem { Text = item.Text, Value = item.Value, Selected = item.Selected }).ToList();
        }

        protected void Init()
        {
            Cybevex.QAWizard.DatasourceQuestion question = Question;

            ShowClear = false;
            ShowUpload = false;
            // These flags come from different settings and can overlap. A Single selection type
            // with a MultiSelectDropdown display sets both IsSingleSelectDropdown and
            // IsMultipleSelectDropdown.
            IsSingleSelectDropdown = question.DatasourceQuestionModel.SelectionType == SelectionType.Single;
            IsMultipleSelectList = question.DatasourceQuestionModel.SelectionType == SelectionType.Multiple &&
                question.DatasourceQuestionModel.DisplayType == QuestionDisplayType.List;
            IsMultipleSelectDropdown = question.DatasourceQuestionModel.DisplayType == QuestionDisplayType.MultiSelectDropdown;

            if (string.IsNullOrEmpty(question.DatasourceQuestionModel.DisplayField))
            {
                question.LastValidationMessage = Resources.Strings.WarningDisplayFieldNotDefined;
            }

            // Unlike the other datasource view models, the upload case does not skip filling the
            // data.
            if (question.DatasourceQuestionModel.AllowUserUpload && !question.IsCustomDataSet)
            {
                ShowUpload = true;
            }
            else if (question.DatasourceQuestionModel.AllowUserUpload && question.IsCustomDataSet)
            {
                ShowClear = true;
            }
            // SetDisplayText reads Data, so the list is filled during construction for this
            // display type.
            if (IsMultipleSelectDropdown)
            {
                SetDisplayText();
            }
        }

        public void FillData()
        {
            List<ListItem> dataItems = new List<ListItem>();
            Cybevex.QAWizard.DatasourceQuestion question = Question;

            try
            {
                question.CheckFilters(true);

                List<object> values;

                //Fill drop-down/list
                if (!string.IsNullOrEmpty(question.DatasourceQuestionModel.AnswerDisplayField))
                {
                    // AnswerDisplayField, when set, takes precedence over DisplayField for the
                    // item text.
                    values = question.OutputValues(question.DatasourceQuestionModel.AnswerDisplayField, false);
                }
                else
                {
                    values = question.OutputValues(question.DatasourceQuestionModel.DisplayField, false);
                }

                if (question.DatasourceQuestionModel.SelectionType == SelectionType.Single)
                {
                    // The blank placeholder sits at position 0, so data row i is at dataItems[i +
                    // 1] for single selection.
                    dataItems.Add(new ListItem { Text = "", Value = "-1" });
                }

                if (values != null)
                {
                    try
                    {
                        for (int i = 0; i < values.Count; i++)
                        {
                            dataItems.Add(new ListItem { Text = values[i] != null ? values[i].ToString() : "", Value = i.ToString() });
                        }
                    }
                    catch
                    {
                    }

                    if (question.DatasourceQuestionModel.SelectionType == SelectionType.Single)
                    {
                        if (!question.DatasourceQuestionModel.Visibility)
                        {
                            // A question that is not visible has its first real data row
                            // pre-selected.
                            dataItems[1].Selected = true;
                        }
                        else if (question.SelectedIndex >= 0 && question.SelectedIndex + 1 < dataItems.Count)
                        {
                            dataItems[question.SelectedIndex + 1].Selected = true;
                        }
                    }
                    else
                    {
                        // Items are marked before the question is attached to them, so this
                        // initial marking does not write back into SelectedIndices.
                        if (question.SelectedIndices.Count == 0)
                        {
                            //Nothing stored yet - pre-select all
                            foreach (ListItem item in dataItems)
                                item.Selected = true;
                        }
                        else
                        {
                            // Multi-select has no placeholder, so stored indices map directly to
                            // positions. Indices past the end of the list are ignored.
                            if (question.IsSelectionMade)
                            {
                                //Select the list of questions. *note* they are sorted.
                                foreach (string strIndex in question.SelectedIndices)
                                {
                                    int index = Convert.ToInt32(strIndex);
                                    if (index < dataItems.Count) dataItems[index].Selected = true;
                                }
                            }

                        }
                        // Attaching the question last means that only later changes to Selected
                        // update the question's SelectedIndices.
                        foreach (ListItem item in dataItems)
                            item.Question = Question;
                    }
                }
            }
            catch (Exception ex)
            {
                // The error is reported, and Data is still assigned the items built so far.
                SetErrorMessage(ex);
            }

            Data = dataItems;
        }
        public virtual bool IsEditable()
        {
            return Question.IsEditable;
        }
    }
}
