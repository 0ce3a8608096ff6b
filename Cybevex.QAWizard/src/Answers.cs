/*
 * A serializable list of Answer objects with two linear lookups, by GUID and by integer ID. Each
 * returns the first match in list order, or null when none matches.
 */
using System;
using System.Collections.Generic;
using Cybevex.QAWizard.Design;
using Cybevex.Model;

namespace Cybevex.QAWizard
{
    [Serializable()]
    public class Answers : List<Answer>
    {
        public Answer FindAnswer(Guid answerGuid)
        {
            foreach (Answer o in this)
            {
                if (o.AnswerGuid == answerGuid)
                {
                    return o;
                }
            }
            return null;
        }

        /// <summary>
        /// Duplicate IDs are allowed in the list, and only the earliest one is ever returned.
        /// </summary>
        public Answer FindAnswer(int answerId)
        {
            foreach (Answer o in this)
            {
                if (o.ID == answerId)
                {
                    return o;
                }
            }
            return null;
        }
    }
}
