/*
 * A plain list of answer files, so duplicates are allowed and there is no keyed lookup.
 */
using System;
using System.Collections.Generic;

namespace Cybevex.Model
{
    [Serializable]
    public class AnswerFileCollection : List<AnswerFile>
    {
        public AnswerFileCollection() { }
    }
}
