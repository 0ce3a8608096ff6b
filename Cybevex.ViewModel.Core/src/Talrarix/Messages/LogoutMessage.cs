/*
 * Messenger message signalling logout; it carries only its sender.
 */
using TinyMessenger;

namespace Talrarix.Messages
{
    public class LogoutMessage : ITinyMessage
    {
        public object Sender { get; set; }
    }
}
