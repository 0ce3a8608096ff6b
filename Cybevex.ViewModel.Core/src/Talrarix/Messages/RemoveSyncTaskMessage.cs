/*
 * Messenger message asking for a given sync item's task to be removed; the sender stays unset
 * unless assigned.
 */
using Talrarix.Model;
using TinyMessenger;

namespace Talrarix.Messages
{
    public class RemoveSyncTaskMessage : ITinyMessage
    {
        public ISyncItem SyncItem { get; set; }
        public object Sender { get; set; }
        public RemoveSyncTaskMessage(ISyncItem syncItem)
        {
            SyncItem = syncItem;
        }
    }
}
