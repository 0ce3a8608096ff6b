/*
 * Declares the handler signature for active-state change events that receive ActiveEventArgs.
 */
namespace Cybevex.QAWizard
{
    public delegate void ActiveChangedEventHandler(object sender, ActiveEventArgs e);
}
