/*
 * Messenger message carrying notification text, set at construction, plus an optional sender.
 */
using TinyMessenger;

namespace Talrarix.Messages
{
    public class NotificationMessage : ITinyMessage
    {
        public string Text { get; set; }
        public object Sender { get; set; }
        public NotificationMessage(string text)
        {
            Text = text;
        }
    }
}
