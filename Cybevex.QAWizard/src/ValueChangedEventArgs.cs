/*
 * Carries the source of a value change, which is a question, an answer, a project property or only
 * a fragment, together with the fragment it belongs to, and works out the changed value on demand.
 * Constructors given a value, and the project-property one that reads sender.Value at once, mark
 * it as set; otherwise the Value getter derives it from the answer or question on first read and
 * caches it, so later reads return the same object even if the source has changed since.
 */
using System;
using System.Collections.Generic;
using Cybevex.QAWizard;
using Cybevex.Model;

namespace Cybevex.QAWizard
{
    public class ValueChangedEventArgs : EventArgs
    {
        private Question m_Question;
        private Answer m_Answer;
        private bool m_IsValueSet;
        private object m_Value;
        private bool m_TreatAsSingle;
        /// <summary>
        /// The question and answer constructors read it through the sender, so a null sender
        /// throws.
        /// </summary>
        public WizardFragment WizardFragment { get; }

        public ValueChangedEventArgs(WizardFragment wizFrag)
        {
            WizardFragment = wizFrag;
        }

        public ValueChangedEventArgs(Question sender)
        {
            m_Question = sender;
            WizardFragment = sender.WizardFragment;
        }

        public ValueChangedEventArgs(Question sender, object value)
        {
            m_Question = sender;
            m_Value = value;
            m_IsValueSet = true;
            WizardFragment = sender.WizardFragment;
        }

        public ValueChangedEventArgs(Answer sender)
        {
            m_Answer = sender;
            WizardFragment = sender.Question.WizardFragment;
        }

        public ValueChangedEventArgs(Answer sender, object value)
        {
            m_Answer = sender;
            m_Value = value;
            m_IsValueSet = true;
            WizardFragment = sender.Question.WizardFragment;
        }

        /// <summary>
        /// treatAsSingle makes a multiple-selection data-source answer report only its own output
        /// value instead of one value per data row.
        /// </summary>
        public ValueChangedEventArgs(DatasourceAnswer sender, bool treatAsSingle)
        {
            m_Answer = sender;
            m_TreatAsSingle = treatAsSingle;
            WizardFragment = sender.Question.WizardFragment;
        }

        public ValueChangedEventArgs(ProjectProperty sender, WizardFragment wizFrag)
        {
            m_Value = sender.Value;
            m_IsValueSet = true;
            WizardFragment = wizFrag;
        }

        /// <summary>
        /// Checks a data-source answer first, then a logic answer, then any other answer, then a
        /// question; with none of these the value is null.
        /// </summary>
        public object Value
        {
            get
            {
                if (!m_IsValueSet)
                {
                    if (m_Answer != null)
                    {
                        if (m_Answer is DatasourceAnswer)
                        {
                            // Multiple selection always yields a List<object>: one element when
                            // treated as single, one per data row otherwise, and an empty list if
                            // fetching or reading the rows throws any exception.
                            if (m_Answer.Question.QuestionModel.SelectionType == SelectionType.Multiple)
                            {
                                if (m_TreatAsSingle)
                                {
                                    List<object> valueList = new List<object>();
                                    valueList.Add(m_Answer.OutputValue());
                                    m_Value = valueList;
                                }
                                else
                                {
                                    // Try clause handles not having repeat rows and selecting new answers
                                    try
                                    {
                                        List<object> valueList = new List<object>();
                                        IDataResult data = ((DatasourceQuestion)m_Answer.Question).DataSource.GetData(true);

                                        foreach (IDataRow row in data)
                                        {
                                            valueList.Add(((DatasourceAnswer)m_Answer).OutputValue(row));
                                        }

                                        m_Value = valueList;
                                    }
                                    catch (Exception)
                                    {
                                        //Empty List of values as no rows
                                        m_Value = new List<object>();
                                    }
                                }
                            }
                            else
                            {
                                // Single selection yields the output value only when a row is
                                // selected, an index above -1; otherwise an empty string, not
                                // null.
                                if (((DatasourceQuestion)m_Answer.Question).SelectedIndex > -1)
                                {
                                    m_Value = m_Answer.OutputValue();
                                }
                                else
                                {
                                    m_Value = "";
                                }
                            }
                        }
                        else if (m_Answer is LogicAnswer)
                        {
                            m_Value = m_Answer.Selected;
                        }
                        else
                        {
                            m_Value = m_Answer.OutputValue();
                        }
                    }
                    else if (m_Question != null)
                    {
                        m_Value = m_Question.Value;
                    }
                    else
                    {
                        m_Value = null;
                    }
                    // Marked as set even when the result is null, so the derivation runs at most
                    // once.
                    m_IsValueSet = true;
                }
                return m_Value;
            }
        }
    }
}
