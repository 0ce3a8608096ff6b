/*
 * Kinds of condition, numbered 0 to 4; an unset value means Active.
 */
using System;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public enum ConditionType
    {
        Active = 0,
        Visible = 1,
        Editable = 2,
        Repeat = 3,
        Mandatory = 4,
    }
}
