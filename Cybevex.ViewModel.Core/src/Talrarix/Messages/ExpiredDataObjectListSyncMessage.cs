/*
 * Messenger message about expired data-object list sync; it carries only its sender.
 */
using TinyMessenger;

namespace Talrarix.Messages
{
    public class ExpiredDataObjectListSyncMessage : ITinyMessage
    {
        public object Sender { get; set; }
    }
}
