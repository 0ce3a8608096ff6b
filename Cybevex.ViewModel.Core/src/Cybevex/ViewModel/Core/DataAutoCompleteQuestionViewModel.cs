/*
 * Shows a datasource question as an auto-complete list. It builds one ListItem per output value,
 * gives each the row's position as its Value, and takes DisplayText from the selected row. The
 * constructor runs Init, which resets the clear and upload flags and records a warning when no
 * display field is set. Init then either shows the upload option and returns, or fills the data at
 * once. Data is lazy, so reading it while unfilled runs FillData. Failures while filling are
 * reported through SetErrorMessage, and Data is assigned in every case.
 */
using System;
using System.Collections.Generic;

namespace Cybevex.ViewModel.Core
{
    public class DataAutoCompleteQuestionViewModel : QuestionViewModel<Cybevex.QAWizard.DatasourceQuestion>
    {
        /// <summary>
        /// Null means the list has not been built yet; the Data getter relies on this to fill it on
        /// first read.
        /// </summary>
        List<ListItem> m_Data = null;
        bool m_ShowClear;
        bool m_ShowUpload;

        public string DisplayText { get; set; }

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

        public virtual string CacheWarningMessage { get; }
        public virtual string OfflineMessage { get; }
        public virtual bool DisplayOfflineLabel
        {
            get { return false; }
        }

        public DataAutoCompleteQuestionViewModel(Cybevex.QAWizard.DatasourceQuestion model)
            : base(model)
        {
            Init();
        }

        protected void Init()
        {
            Cybevex.QAWizard.DatasourceQuestion question = Question;

            ShowClear = false;
            ShowUpload = false;

            if (string.IsNullOrEmpty(question.DatasourceQuestionModel.DisplayField))
            {
                question.LastValidationMessage = Resources.Strings.WarningDisplayFieldNotDefined;
            }

            // Upload allowed but no custom data set loaded: only the upload option shows and
            // FillData is skipped here, so Data is filled later, on its first read.
            if (question.DatasourceQuestionModel.AllowUserUpload && !question.IsCustomDataSet)
            {
                ShowUpload = true;
                return;
            }
            // A custom data set is already loaded, so the clear option is offered and the data is
            // filled from that set.
            if (question.DatasourceQuestionModel.AllowUserUpload && question.IsCustomDataSet)
            {
                ShowClear = true;
            }

            FillData();
        }

        protected void FillData()
        {
            List<ListItem> dataItems = new List<ListItem>();
            Cybevex.QAWizard.DatasourceQuestion question = Question;

            try
            {
                // Filters are checked before any values are read, as the other datasource view
                // models also do.
                question.CheckFilters(true);
                List<object> values;

                // AnswerDisplayField, when set, supplies the list text. DisplayText below always
                // reads DisplayField instead.
                if (!string.IsNullOrEmpty(question.DatasourceQuestionModel.AnswerDisplayField))
                {
                    values = question.OutputValues(question.DatasourceQuestionModel.AnswerDisplayField, false);
                }
                else
                {
                    values = question.OutputValues(question.DatasourceQuestionModel.DisplayField, false);
                }

                if (values != null)
                {
                    try
                    {
                        for (int i = 0; i < values.Count; i++)
                        {
                            // Value is the zero-based row index as text, so the third row gets
                            // "2", and a null value shows as empty text. An exception here is
                            // swallowed and keeps the items added so far.
                            dataItems.Add(new ListItem { Text = values[i] != null ? values[i].ToString() : "", Value = i.ToString() });
                        }
                    }
                    catch
                    {
                    }
                }

                //Set display text
                if (question.SelectedIndex != -1)
                {
                    // Runs only when a row is selected, since -1 means none. With no selection,
                    // DisplayText keeps whatever value it already had.
                    object displayValue = question.OutputValue(question.SelectedIndex, question.DatasourceQuestionModel.DisplayField, false);
                    if (displayValue == null)
                    {
                        DisplayText = "";
                    }
                    else
                    {
                        DisplayText = displayValue.ToString();
                    }
                }
            }
            catch (Exception ex)
            {
                SetErrorMessage(ex);
            }

            // This is assigned even after an error, so m_Data stops being null and the Data getter
            // does not refill it; the list may then be partial or empty.
            Data = dataItems;
        }

        /// <summary>
        /// Virtual so derived view models can change editability; Editable reads this.
        /// </summary>
        public virtual bool IsEditable()
        {
            return Question.IsEditable;
        }
    }
}
