/*
 * Messenger message signalling that a page repeat was added; it carries only its sender.
 */
using TinyMessenger;

namespace Talrarix.Messages
{
    public class PageRepeatAddedMessage : ITinyMessage
    {
        public object Sender { get; set; }
    }
}
