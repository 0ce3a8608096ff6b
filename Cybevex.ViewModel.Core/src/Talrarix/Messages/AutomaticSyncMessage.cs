/*
 * Messenger message signalling automatic sync; it carries only its sender.
 */
using TinyMessenger;

namespace Talrarix.Messages
{
    public class AutomaticSyncMessage : ITinyMessage
    {
        public object Sender { get; set; }
    }
}
