/*
 * One key field id with its entered value, read by DataSearchQuestionViewModel.LoadData.
 */
namespace Cybevex.ViewModel.Core
{
    public class KeyFieldValue
    {
        public int Id { get; set; }
        public string Value { get; set; }
    }
}
