/*
 * Text, value and selected flag for one list option. ToString returns Text for display.
 */
namespace Cybevex.ViewModel.Core
{
    public class SelectListItem
    {
        public string Text { get; set; }
        public string Value { get; set; }
        public bool Selected { get; set; }
        public override string ToString()
        {
            return Text;
        }
    }
}
