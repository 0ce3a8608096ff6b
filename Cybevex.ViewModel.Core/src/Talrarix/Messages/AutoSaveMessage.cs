/*
 * Messenger message signalling auto-save; it carries only its sender.
 */
using TinyMessenger;

namespace Talrarix.Messages
{
    public class AutoSaveMessage : ITinyMessage
    {
        public object Sender { get; set; }
    }
}
