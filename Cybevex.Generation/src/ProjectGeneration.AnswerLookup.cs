using System;

namespace Cybevex.Generation
{
    public partial class ProjectGeneration
    {
        /// <summary>
        /// The value of the answer with this guid, looked up in the fragment being generated and then
        /// in its layout fragment, for a metadata element. "string" gives the formatted output;
        /// other kinds ("bool", "date") give the raw value for the caller to convert. Null when no
        /// question holds the answer.
        /// </summary>
        private object GetAnswerValue(Guid answerGuid, string valueKind)
        {
            foreach (var fragment in new[] { m_Wizard, m_Wizard.LayoutFragment })
            {
                if (fragment == null)
                {
                    continue;
                }

                foreach (var page in fragment.Children)
                {
                    foreach (var question in page.GetAllChildQuestions())
                    {
                        var answer = question.FindAnswer(answerGuid);
                        if (answer != null)
                        {
                            return answer.OutputValue(valueKind == "string");
                        }
                    }
                }
            }

            return null;
        }
    }
}
