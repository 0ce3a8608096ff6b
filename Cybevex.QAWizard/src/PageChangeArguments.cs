/*
 * Describes a page change: the old and new pages with their repeat indexes, which stay -1 unless a
 * caller sets them.
 */
namespace Cybevex.QAWizard
{
    public class PageChangeArguments
    {
        public PageChangeArguments()
        {
            OldRepeatIndex = -1;
            NewRepeatIndex = -1;        
        }

        public Page OldPage { get; set; }
        public Page NewPage { get; set; }
        public int OldRepeatIndex { get; set; }
        public int NewRepeatIndex { get; set; }        
    }
}
