/*
 * One entry of a datasource list: its display text, its row index as Value, and its selection
 * state. When a multiple-selection question is attached, changing Selected keeps the question's
 * SelectedIndices in step.
 */
using Cybevex.QAWizard;

namespace Cybevex.ViewModel.Core
{
    public class ListItem
    {
        bool m_Selected;
        public string Text { get; set; }
        public string Value { get; set; }
        public DatasourceQuestion Question { get; set; }
        public bool Selected { 
            get {
                return m_Selected;
            }
            set {
                // Only real changes act, so setting the same value again leaves the question
                // untouched.
                if (m_Selected != value)
                {
                    m_Selected = value;
                    if (Question != null && Question.QuestionModel.SelectionType == Cybevex.Model.SelectionType.Multiple)
                    {
                        if (m_Selected == false)
                        {
                            // Deselecting removes this item's index from the question.
                            Question.RemoveFromSelectedIndices(this.Value);
                        }
                        else
                        {
                            // Update SelectedIndices but keep it sorted in ascending order
                            System.Collections.Generic.List<int> newIndices = new System.Collections.Generic.List<int>();
                            // Selecting merges this index with the stored ones, skipping "None"
                            // entries, and sorts them as numbers so that "10" follows "9". For
                            // example, stored "1","5" plus Value "3" become "1","3","5". A
                            // non-numeric Value makes int.Parse throw.
                            newIndices.Add(int.Parse(this.Value));

                            foreach (string i in Question.SelectedIndices)
                            {
                                if (!i.Equals("None"))
                                {
                                    newIndices.Add(int.Parse(i));
                                }
                            }

                            newIndices.Sort();
                            System.Collections.Generic.List<string> sortedIndices = new System.Collections.Generic.List<string>();
                            foreach (int i in newIndices)
                            {
                                sortedIndices.Add(i.ToString());
                            }

                            Question.SelectedIndices = sortedIndices;
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Returns Text, so controls that display items through ToString show the item text.
        /// </summary>
        public override string ToString()
        {
            return Text;
        }
    }
}
