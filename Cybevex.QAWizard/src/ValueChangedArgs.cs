/*
 * Declares the handler signature for value change events that carry ValueChangedEventArgs.
 */
namespace Cybevex.QAWizard
{
    public delegate void ValueChangedEventHandler(object sender, ValueChangedEventArgs e);
}
