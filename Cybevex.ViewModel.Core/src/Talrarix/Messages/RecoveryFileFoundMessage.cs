/*
 * Messenger message signalling that a recovery file was found; it carries only its sender.
 */
using TinyMessenger;

namespace Talrarix.Messages
{
    public class RecoveryFileFoundMessage : ITinyMessage
    {
        public object Sender { get; set; }
    }
}
