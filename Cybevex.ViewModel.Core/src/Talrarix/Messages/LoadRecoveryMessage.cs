/*
 * Messenger message signalling recovery loading; it carries only its sender.
 */
using TinyMessenger;

namespace Talrarix.Messages
{
    public class LoadRecoveryMessage : ITinyMessage
    {
        public object Sender { get; set; }
    }
}
