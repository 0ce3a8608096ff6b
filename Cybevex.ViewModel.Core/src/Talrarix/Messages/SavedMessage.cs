/*
 * Messenger message signalling that something was saved; it carries only its sender.
 */
using TinyMessenger;

namespace Talrarix.Messages
{
    public class SavedMessage : ITinyMessage
    {
        public object Sender { get; set; }
    }
}
