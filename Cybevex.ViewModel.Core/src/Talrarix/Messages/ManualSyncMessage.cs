/*
 * Messenger message signalling a manual sync; it carries only its sender.
 */
using TinyMessenger;

namespace Talrarix.Messages
{
    public class ManualSyncMessage : ITinyMessage
    {
        public object Sender { get; set; }
    }
}
