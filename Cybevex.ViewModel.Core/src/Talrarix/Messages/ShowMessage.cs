/*
 * Messenger message carrying text to show and whether it reports success, both passed to its
 * constructor.
 */
using TinyMessenger;

namespace Talrarix.Messages
{
    public class ShowMessage : ITinyMessage
    {
        public object Sender { get; set; }
        public string Message { get; set; }
        public bool IsSuccess { get; set; }
        public ShowMessage(string message, bool isSuccess)
        {
            Message = message;
            IsSuccess = isSuccess;
        }
    }
}
