/*
 * Approval values Approved 2 and Unapproved 0, with Both set to -1, outside both.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum ApprovalState
    {
        Approved = 2,
        Unapproved = 0,
        Both = -1
    }
}
