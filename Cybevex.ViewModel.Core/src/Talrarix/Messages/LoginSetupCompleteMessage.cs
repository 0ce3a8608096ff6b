/*
 * Messenger message signalling that login setup completed; it carries only its sender.
 */
using TinyMessenger;

namespace Talrarix.Messages
{
    public class LoginSetupCompleteMessage : ITinyMessage
    {
        public object Sender { get; set; }
    }
}
