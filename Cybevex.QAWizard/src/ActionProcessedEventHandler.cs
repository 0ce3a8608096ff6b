/*
 * Declares the handler signature for events that carry an ActionProcessedEventArgs payload.
 */
namespace Cybevex.QAWizard
{
    public delegate void ActionProcessedEventHandler(object sender, ActionProcessedEventArgs e);    
}
