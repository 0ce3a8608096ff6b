/*
 * Messenger message carrying an activity flag and its optional sender.
 */
using TinyMessenger;

namespace Talrarix.Messages
{
    public class ActivityMessage : ITinyMessage
    {
        public bool IsActivity { get; set; }

        public object Sender { get; set; }
    }
}
