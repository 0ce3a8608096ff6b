/*
 * Holds only the save message description for a save prompt.
 */
using Talrarix.ViewModel;

namespace Cybevex.ViewModel.Core
{
    public class SavePromptViewModel : ViewModelBase
    {
        public string SaveMessageDescription { get; set; }
    }
}
