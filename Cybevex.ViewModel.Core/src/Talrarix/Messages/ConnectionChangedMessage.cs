/*
 * Messenger message signalling a connection change; it carries only its sender.
 */
using TinyMessenger;

namespace Talrarix.Messages
{
    public class ConnectionChangedMessage : ITinyMessage
    {
        public object Sender { get; set; }
    }
}
