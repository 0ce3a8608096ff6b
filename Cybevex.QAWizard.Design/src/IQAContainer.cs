namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Marks a layout container that holds questions (page, tab page, column).
    /// </summary>
    public interface IQAContainer
    {
    }
}
