/*
 * Messenger message describing a wizard page move: move type, direction, page index, page repeat
 * index and page guid, all set through properties.
 */
using System;
using TinyMessenger;

namespace Talrarix.Messages
{
    public class WizardMovePageMessage : ITinyMessage
    {
        public MoveType MoveType { get; set; }
        public MoveDirection Direction { get; set; }
        public int PageIndex { get; set; }
        public int PageRepeatIndex { get; set; }
        public Guid PageGuid { get; set; }
        public object Sender { get; set; }
    }
}
