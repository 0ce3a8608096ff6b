/*
 * Prepares a datasource question shown through a popup. The constructor runs Init, which resets
 * the flags and checks filters. Init then either shows the upload option and stops, or computes
 * SelectedIndex, DisplayText and FilterIds. SelectedIndex holds one index or a comma-separated
 * list. FilterIds packs the question's user filters as id*value pairs joined by "|". Any exception
 * in that second part is swallowed, keeping whatever was set before it failed.
 */
using System;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using Microsoft.Practices.ServiceLocation;
using Cybevex.Model;

namespace Cybevex.ViewModel.Core
{
    public class DataPopupQuestionViewModel : QuestionViewModel<Cybevex.QAWizard.DatasourceQuestion>
    {
        public string SelectedIndex { get; set; }
        bool m_ShowClear { get; set; }
        bool m_ShowUpload { get; set; }
        string m_DisplayText { get; set; }
        /// <summary>
        /// For example, filters (3, "A") and (7, "B") give "3*A|7*B".
        /// </summary>
        public string FilterIds { get; set; }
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

        public DataPopupQuestionViewModel(Cybevex.QAWizard.DatasourceQuestion model)
            : base(model)
        {
            Init();
        }

        protected void Init()
        {
            Cybevex.QAWizard.DatasourceQuestion question = Question;

            ShowClear = false;
            ShowUpload = false;
            FilterIds = "";
            // The filters are checked with false here and again with true inside the try block
            // below.
            question.CheckFilters(false);

            // In the upload case, Init returns before DisplayText and FilterIds are set, so
            // FilterIds stays empty.
            if (question.DatasourceQuestionModel.AllowUserUpload && !question.IsCustomDataSet)
            {
                ShowUpload = true;
                SelectedIndex = question.SelectedIndex.ToString();
                return;
            }
            if (question.DatasourceQuestionModel.AllowUserUpload && question.IsCustomDataSet)
            {
                ShowClear = true;
            }

            try
            {
                question.CheckFilters(true);
                if (question.DatasourceQuestionModel.SelectionType == SelectionType.Single)
                {
                    SelectedIndex = question.SelectedIndex.ToString();
                }
                else
                {
                    SelectedIndex = String.Join(",", question.SelectedIndices);
                }

                //Set display text
                SetDisplayText(SelectedIndex);

                //Set filter
                foreach (UserFilter userFilter in question.UserFilters)
                {
                    FilterIds += userFilter.Id.ToString() + "*" + userFilter.Value + "|";
                }

                // Removes the trailing separator. TrimEnd strips every trailing '|', including any
                // at the end of the last value.
                FilterIds = FilterIds.TrimEnd(new char[] { '|' });
            }
            catch
            {
            }
        }

        /// <summary>
        /// For single selection with an empty or "-1" index, DisplayText is left unchanged.
        /// </summary>
        protected void SetDisplayText(string currentIndex)
        {
            Cybevex.QAWizard.DatasourceQuestion question = Question;

            if (question.DatasourceQuestionModel.SelectionType == SelectionType.Single && currentIndex != "" && currentIndex != "-1")
            {
                // With a display field, the text is that field's value at the selected row, or
                // NoneSelected when the value is null. Without one, the text is a one-item count.
                if (question.DatasourceQuestionModel.DisplayField != "")
                {
                    try
                    {
                        // A non-numeric index makes Convert.ToInt32 throw. The exception is logged
                        // with the question ID and DisplayText is left as it was.
                        object value = question.OutputValue(Convert.ToInt32(currentIndex), question.DatasourceQuestionModel.DisplayField, false);
                        if (value == null)
                        {
                            DisplayText = Resources.Strings.NoneSelected;
                        }
                        else
                        {
                            DisplayText = value.ToString();
                        }
                    }
                    catch (Exception ex)
                    {
                        LogErrorException("Error setting display text on Question " + question.ID, ex);
                    }
                }
                else
                {
                    DisplayText = string.Format(Resources.Strings.NumberSelected, "1 ");
                }
            }
            else if (question.DatasourceQuestionModel.SelectionType == SelectionType.Multiple)
            {
                try
                {
                    Question.OutputValues(((Cybevex.QAWizard.Design.DatasourceQuestion)Question.QuestionModel).DisplayField, false);
                }
                catch { }

                // With no selection made, the text is NoneSelected. Otherwise it shows the number
                // of stored indices; if none are stored, it uses the full row count, so 12 rows
                // gives NumberSelected formatted with 12.
                if (question.IsSelectionMade == false)
                {
                    DisplayText = Resources.Strings.NoneSelected;
                }
                else if (question.SelectedIndices.Count != 0)
                {
                    DisplayText = string.Format(Resources.Strings.NumberSelected, question.SelectedIndices.Count);
                }
                else
                {
                    DisplayText = string.Format(Resources.Strings.NumberSelected, question.RowCount());
                }
            }
        }

    }
}
