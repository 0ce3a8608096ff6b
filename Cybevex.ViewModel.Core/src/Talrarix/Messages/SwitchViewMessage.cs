/*
 * Messenger message carrying the view model to switch to, given at construction, plus an optional
 * sender.
 */
using TinyMessenger;
using Talrarix.ViewModel;

namespace Talrarix.Messages
{
    public class SwitchViewMessage : ITinyMessage
    {
        public ViewModelBase ViewModel { get; set; }
        public object Sender { get; set; }

        public SwitchViewMessage(ViewModelBase viewModel)
        {
            ViewModel = viewModel;
        }
    }
}
