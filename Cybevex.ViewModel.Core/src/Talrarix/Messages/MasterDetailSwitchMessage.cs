/*
 * Messenger message signalling a master/detail switch; it carries only its sender.
 */
using TinyMessenger;

namespace Talrarix.Messages
{
    public class MasterDetailSwitchMessage : ITinyMessage
    {
        public object Sender { get; set; }
    }
}
