/*
 * Messenger message asking for dashboard changes to be serialized for the list named at
 * construction.
 */
using TinyMessenger;

namespace Talrarix.Messages
{
    public class SerializeDashboardChangesMessage : ITinyMessage
    {
        public object Sender { get; set; }
        public string ListName { get; set; }

        public SerializeDashboardChangesMessage(string listName)
        {
            ListName = listName;
        }
    }
}
