/*
 * Messenger message asking for the home list to refresh; it carries only its sender.
 */
using TinyMessenger;

namespace Talrarix.Messages
{
    public class RefreshHomeListMessage : ITinyMessage
    {
        public object Sender { get; set; }
    }
}
