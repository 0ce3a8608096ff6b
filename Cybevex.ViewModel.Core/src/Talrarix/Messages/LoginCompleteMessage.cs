/*
 * Messenger message signalling that login completed, with a first-time-login flag set by its
 * constructor.
 */
using TinyMessenger;

namespace Talrarix.Messages
{
    public class LoginCompleteMessage : ITinyMessage
    {
        public bool IsFirstTimeLogin { get; set; }
        public object Sender { get; set; }
        public LoginCompleteMessage(bool firstTimeLogin)
        {
            IsFirstTimeLogin = firstTimeLogin;
        }
    }
}
