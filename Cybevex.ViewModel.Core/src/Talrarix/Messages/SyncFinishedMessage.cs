/*
 * Messenger message signalling that sync finished; it carries only its sender.
 */
using TinyMessenger;

namespace Talrarix.Messages
{
    public class SyncFinishedMessage : ITinyMessage
    {
        public object Sender { get; set; }
    }
}
