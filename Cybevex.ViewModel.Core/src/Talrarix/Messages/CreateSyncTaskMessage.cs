/*
 * Messenger message asking for a sync task for a sync item. Its insertion mode defaults to Append
 * when the one-argument constructor is used. Sender stays null unless assigned.
 */
using Talrarix.Model;
using TinyMessenger;

namespace Talrarix.Messages
{
    public class CreateSyncTaskMessage : ITinyMessage
    {
        public ISyncItem SyncItem { get; set; }
        public SyncItemInsertionMode Mode { get; set; }
        public object Sender { get; set; }
        public CreateSyncTaskMessage(ISyncItem syncItem)
        {
            SyncItem = syncItem;
            Mode = SyncItemInsertionMode.Append;
        }

        public CreateSyncTaskMessage(ISyncItem syncItem, SyncItemInsertionMode mode)
        {
            SyncItem = syncItem;
            Mode = mode;
        }
    }
}
