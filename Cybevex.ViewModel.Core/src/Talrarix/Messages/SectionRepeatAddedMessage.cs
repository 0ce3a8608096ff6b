/*
 * Messenger message signalling that a section repeat was added; it carries only its sender.
 */
using TinyMessenger;

namespace Talrarix.Messages
{
    public class SectionRepeatAddedMessage : ITinyMessage
    {
        public object Sender { get; set; }
    }
}
