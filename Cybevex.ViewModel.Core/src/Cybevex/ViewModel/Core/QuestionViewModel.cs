/*
 * Adapts a Question for display by exposing its text and value as sanitized HTML, building an
 * analytics label, caching the question's repeat path and turning exceptions into a stored error
 * message. HtmlErrorMessage only has something to show after SetErrorMessage has run, and what
 * SetErrorMessage stores depends on the session's troubleshooting settings. Subclasses can replace
 * the analytics label and decide whether the question text is shown.
 */
using Talrarix.ViewModel;
using Cybevex.Common;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design.Extensions;
using Cybevex.ViewModel.Core.Resources;
using System;
using System.ComponentModel;

namespace Cybevex.ViewModel.Core
{
    public class QuestionViewModel<T> : ViewModelBase where T : Question
    {
        /// <summary>
        /// Null means not yet computed; RepeatPath fills it on first read and returns that cached
        /// value from then on.
        /// </summary>
        private string m_RepeatPath;
        /// <summary>
        /// Plain-text error written by SetErrorMessage, with lines separated by Constants.NewLine;
        /// it is protected so subclasses can read or set it.
        /// </summary>
        protected string m_DataError;

        public T Question { get; set; }
        public bool ShowQuestionText 
        {
            get
            {
                return ShouldShowQuestionText();
            }
        }
        public bool ShowHeader { get; set; } = true;

        public QuestionViewModel(T question)
        {
            Question = question;
        }

        public override INotifyPropertyChanged VisibilityChangedSource()
        {
            return Question;
        }

        public virtual bool ShouldShowQuestionText()
        {
            return true;
        }

        public bool LogInteractions 
        {
            get
            {
                // Read through the question's fragment and session on each access, so it tracks
                // the session's current setting.
                return Question.WizardFragment.WizardSession.LogInteractions;
            }
        }

        /// <summary>
        /// The label is capped at 100 characters by shortening only the id part, so the question
        /// suffix stays whole; e.g. a 110-character id with suffix "_q7" gives 113 characters, so
        /// 13 are cut from the id, leaving 100.
        /// </summary>
        public virtual string AnalyticsID
        {
            get
            {
                string id = "";
                string questionGroup = "";
                string label = "";

                // Datasource and geolocation questions are labelled by their value field or a
                // fixed name rather than by an answer.
                if (Question is DatasourceQuestion || Question is GeolocationQuestion)
                {
                    if (Question is DatasourceQuestion)
                        id = "Unique Field_" + ((DatasourceQuestion)(object)Question).DatasourceQuestionModel.ValueField;
                    else if (Question is GeolocationQuestion)
                        id = "Geolocation";

                    questionGroup = "_q" + Question.ID;
                    label = id + "_q" + Question.ID;
                    if (label.Length > 100) // Google Analytics max
                    {
                        int excessChars = label.Length - 100;
                        label = id.Substring(0, id.Length - excessChars) + questionGroup;
                    }
                    return label;
                }

                // Otherwise the first answer's name and ID form the label; with no answers the
                // label is just the question ID.
                if (Question.Answers.Count > 0)
                {
                    var answer = Question.Answers[0].AnswerModel;
                    id = answer.Name;
                    questionGroup = "_q" + Question.ID + "." + answer.ID;
                    label = id + questionGroup;
                    if (label.Length > 100) // Google Analytics max
                    {
                        int excessChars = label.Length - 100;
                        label = id.Substring(0, id.Length - excessChars) + questionGroup;
                    }
                    return label;
                }

                return "_q" + Question.ID;
            }
        }

        public string RepeatPath
        {
            get
            {
                if (m_RepeatPath == null)
                {
                    //Load repeat ids
                    if (Question.LayoutRepeatParent == null)
                    {
                        m_RepeatPath = "";
                    }
                    else
                    {

                        m_RepeatPath = Question.LayoutRepeatParent.RepeatPath();
                    }
                }
                return m_RepeatPath;
            }

        }

        public void SetErrorMessage(Exception ex)
        {
            m_DataError = ex.Message;

            // With full messages, each inner exception message is appended on its own line,
            // outermost first; otherwise a hint line is added only when troubleshooting is
            // available.
            if (Question.WizardFragment.WizardSession.Troubleshooting.FullMessages)
            {
                Exception innerException = ex;
                while (innerException.InnerException != null)
                {
                    innerException = innerException.InnerException;
                    m_DataError = m_DataError + Constants.NewLine + innerException.Message;
                }
            }
            else if (Question.WizardFragment.WizardSession.Troubleshooting.HasTroubleshooting)
            {
                m_DataError = m_DataError + Constants.NewLine + Strings.DatasourceForMoreInformation;
            }
        }

        public virtual string HtmlErrorMessage {
            get
            {
                // Newlines become <br> before sanitizing; with no stored error an empty string is
                // returned.
                if (!string.IsNullOrEmpty(m_DataError))
                {
                    return HtmlParsing.Sanitize(m_DataError.Replace(Constants.NewLine, "<br>"));
                }
                return "";
            }
        }

        public string HtmlTextFormatted
        {
            get
            {
                return HtmlParsing.Sanitize(Question.TextFormatted);
            }
        }
        public string HtmlValue
        {
            get
            {
                var val = Question.Value;
                // A null value is shown as an empty string.
                return HtmlParsing.Sanitize(val == null ? "" : val.ToString());
            }
        }
    }
}
