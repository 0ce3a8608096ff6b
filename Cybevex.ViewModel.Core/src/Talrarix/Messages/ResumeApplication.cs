/*
 * Messenger message signalling that the application resumed; it carries only its sender.
 */
using TinyMessenger;

namespace Talrarix.Messages
{
    public class ResumeApplication : ITinyMessage
    {
        public object Sender { get; set; }
    }
}
