/*
 * Holds the view state for a datasource question shown as a field with key-field filters. The
 * constructor checks filters and sets IsMultipleSelect, but it does not call Init; Init must be
 * called separately to reset the flags, clear Filters and write SelectedIndex. Filters is built
 * lazily from the required key fields, which come from IDataService through the service locator.
 * Values are filled in from the entered user filters in popup display, or from the question's
 * UserFilters otherwise. ShowClear and ShowUpload always read false while the question displays as
 * a popup.
 */
using System;
using System.Collections.Generic;
using Cybevex.QAWizard;
using Cybevex.Model;
using Microsoft.Practices.ServiceLocation;
using Cybevex.QAWizard.Design;
using System.Linq;

namespace Cybevex.ViewModel.Core
{
    public class DataFieldQuestionViewModel : QuestionViewModel<Cybevex.QAWizard.DatasourceQuestion>
    {
        bool m_ShowClear { get; set; }
        bool m_ShowUpload { get; set; }
        bool m_Offline { get; set; }
        /// <summary>
        /// Null means not built yet; reading Filters builds it. Init sets it back to null to force
        /// a rebuild.
        /// </summary>
        List<KeyFieldViewModel> m_Filters;

        /// <summary>
        /// Holds either one index or a comma-separated list of indices, depending on the selection
        /// type (see Init).
        /// </summary>
        public string SelectedIndex { get; set; }
        public bool ShowQuestionTemplate { get; set; }
        public bool IsMultipleSelect { get; set; }

        /// <summary>
        /// CurrentSelectedIndex is what GetSelectedIndex returns, and CurrentUserFilters supplies
        /// prefilled values in popup display.
        /// </summary>
        public string CurrentSelectedIndex { get; set; }
        public List<UserFilter> CurrentUserFilters { get; set; }
        public string QueryString { get; set; }

        public virtual string CacheWarningMessage { get; }
        public virtual string OfflineMessage { get; }
        public virtual bool DisplayOfflineLabel
        {
            get { return false; }
        }

        public List<KeyFieldViewModel> Filters
        {
            get
            {
                try
                {
                    if (m_Filters == null)
                    {
                        m_Filters = new List<KeyFieldViewModel>();

                        // Popup display takes values from the filters the user entered, through a
                        // virtual method that derived classes can override.
                        if (IsInPopupWindow())
                        {
                            List<UserFilter> enteredFilters = GetEnteredUserFilters();
                            foreach (KeyField requiredField in GetRequiredKeyFields())
                            {
                                string defaultValue = "";
                                foreach (UserFilter userFilter in enteredFilters)
                                {
                                    // The loop does not stop at a match, so when two entered
                                    // filters share an Id, the later one's value is kept.
                                    if (userFilter.Id == requiredField.KeyFieldId)
                                    {
                                        defaultValue = userFilter.Value;
                                    }
                                }
                                m_Filters.Add(new KeyFieldViewModel { Title = requiredField.DisplayName, Id = requiredField.KeyFieldId, Value = defaultValue });
                            }
                        }
                        else
                        {
                            // Outside a popup, the question's own UserFilters supply the values,
                            // and the first filter with a matching Id wins.
                            foreach (KeyField @field in GetRequiredKeyFields())
                            {
                                string valueForKey = "";
                                if (Question.UserFilters != null)
                                {
                                    KeyField currentKeyField = @field;
                                    UserFilter filter = Question.UserFilters.FirstOrDefault(uf => uf.Id == currentKeyField.KeyFieldId);
                                    if (filter != null)
                                    {
                                        valueForKey = filter.Value;
                                    }
                                }

                                m_Filters.Add(new KeyFieldViewModel { Title = @field.DisplayName, Id = @field.KeyFieldId, Value = valueForKey });
                            }
                        }
                    }
                }
                catch
                {
                    // Any failure, including GetRequiredKeyFields throwing on a null result,
                    // leaves Filters null. The next read then tries to build it again.
                    m_Filters = null;
                }

                return m_Filters;
            }
            set
            {
                m_Filters = value;
                RaisePropertyChanged("Filters");
            }
        }

        public bool ShowClear
        {
            // The stored flag is kept, but the getter hides it in popup display.
            get { return m_ShowClear && !IsInPopupWindow(); }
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
            get { return m_ShowUpload && !IsInPopupWindow(); }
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
            // The field is editable only when the question is editable and its selection type is
            // not None.
            get { return IsEditable() && Question.DatasourceQuestionModel.SelectionType != SelectionType.None; }
        }
        public DataFieldQuestionViewModel(Cybevex.QAWizard.DatasourceQuestion model)
            : base(model)
        {
            ShowQuestionTemplate = true;
            model.CheckFilters(false);

            IsMultipleSelect = model.DatasourceQuestionModel.SelectionType == SelectionType.Multiple;
        }

        public virtual void Init()
        {
            Cybevex.QAWizard.DatasourceQuestion question = Question;

            ShowClear = false;
            ShowUpload = false;
            Filters = null;

            // In the upload case, SelectedIndex takes the single index and Init returns before the
            // clear flag and the multi-select join.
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

            if (question.QuestionModel.SelectionType == SelectionType.Single)
            {
                SelectedIndex = question.SelectedIndex.ToString();
            }
            else
            {
                // Multiple selection joins the stored indices, so "0" and "3" become "0,3".
                SelectedIndex = String.Join(",", question.SelectedIndices);
            }
        }

        /// <summary>
        /// This decides both where filter values come from and whether clear and upload are shown.
        /// </summary>
        public virtual bool IsInPopupWindow()
        {
            return Question.QuestionModel.DisplayType == QuestionDisplayType.Popup;
        }

        protected virtual string GetSelectedIndex()
        {
            return CurrentSelectedIndex;
        }

        /// <summary>
        /// The list is created on first use, so callers never receive null.
        /// </summary>
        protected virtual List<UserFilter> GetEnteredUserFilters()
        {
            if (CurrentUserFilters == null)
            {
                CurrentUserFilters = new List<UserFilter>();
            }
            return CurrentUserFilters;
        }

        List<KeyField> GetRequiredKeyFields()
        {
            // Key fields are fetched for the question's data object. A null result throws, and the
            // Filters getter catches it.
            List<KeyField> requiredFields = ServiceLocator.Current.GetInstance<IDataService>().GetRequiredKeyFields(Question.DatasourceQuestionModel.DataObjectGuid);
            if (requiredFields == null)
                throw new Exception("Unable to fetch key fields");
            return requiredFields;
        }

        public virtual bool IsEditable()
        {
            return Question.IsEditable;
        }
    }

    /// <summary>
    /// One filter entry in the view: the key field's display name, its id, and the value entered or
    /// stored for it.
    /// </summary>
    public class KeyFieldViewModel
    {
        public string Title { get; set; }
        public int Id { get; set; }
        public string Value { get; set; }
    }
}
