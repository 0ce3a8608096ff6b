/*
 * Runtime copy of a design-time project property. It holds a string value tied to a wizard
 * fragment and raises ValueChanged when the value actually changes. Each distinct handler is added
 * at most once.
 */
using System;

namespace Cybevex.QAWizard
{
    [Serializable]
    public class ProjectProperty
    {
        public Cybevex.QAWizard.Design.ProjectProperty Model { get; private set; }

        public string Name { get; set; }

        private string m_Value;
        private WizardFragment m_WizardFragment;

        public string Value
        {
            get { return m_Value; }
            set
            {
                // Ordinal comparison: assigning the same text raises nothing, while null to ""
                // counts as a change.
                if (!string.Equals(m_Value, value))
                {
                    m_Value = value;

                    ValueChangedEventArgs e = new ValueChangedEventArgs(this, m_WizardFragment);
                    if (m_ValueChanged != null) m_ValueChanged(this, e);
                }
            }
        }

        internal ProjectProperty Clone(WizardFragment wizardFragment)
        {
            // The new instance has no handlers yet, so assigning Value here raises no event.
            return new ProjectProperty(Model, wizardFragment) { Value = Value };
        }

        public ProjectProperty(Cybevex.QAWizard.Design.ProjectProperty model, WizardFragment wizardFragment)
        {
            Model = model;
            Name = model.Name;
            // The field is set directly, so the initial value never raises ValueChanged.
            m_Value = model.InitialValue;
            m_WizardFragment = wizardFragment;
        }

        private event ValueChangedEventHandler m_ValueChanged;
        public event ValueChangedEventHandler ValueChanged
        {
            add
            {
                // A delegate already in the invocation list is skipped, so subscribing the same
                // handler twice still calls it once.
                if (m_ValueChanged == null || Array.IndexOf(m_ValueChanged.GetInvocationList(), value) == -1)
                    m_ValueChanged += value;
            }
            remove { m_ValueChanged -= value; }
        }
    }
}
