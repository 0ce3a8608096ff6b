/*
 * Six generation contexts valued 0 to 5, with Completion as the default.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum GenerationType
    {
        Completion = 0,
        Preview = 1,
        Workflow = 2,
        RunActionButton = 3,
        Answerfile = 4,
        ListExport = 5
    }
}
