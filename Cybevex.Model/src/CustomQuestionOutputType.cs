/*
 * Output formats Text 0, which is the default, Image 1 and Html 2.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum CustomQuestionOutputType
    {
        Text = 0,
        Image = 1,
        Html = 2
    }
}
