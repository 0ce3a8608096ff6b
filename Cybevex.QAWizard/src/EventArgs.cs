/*
 * Two event-argument types that carry changed values to event handlers: one holds a single old/new
 * value pair, and the other holds a list of new values. Both are read-only after construction.
 */
using System;
using System.Collections.Generic;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// The values are typed as object, so handlers must cast them to the type the raiser used.
    /// </summary>
    public class ValueEventArgs : EventArgs
    {
        private object m_OldValue;
        private object m_NewValue;

        public ValueEventArgs(object oldValue, object newValue)
        {
            m_OldValue = oldValue;
            m_NewValue = newValue;
        }

        public object OldValue
        {
            get { return m_OldValue; }
        }

        public object NewValue
        {
            get { return m_NewValue; }
        }
    }

    /// <summary>
    /// Stores the list reference it is given without copying it, so later changes to that list show
    /// through NewValues.
    /// </summary>
    public class ValuesEventArgs : EventArgs
    {
        private List<Object> m_NewValues;

        public ValuesEventArgs(List<Object> newValues)
        {
            m_NewValues = newValues;
        }

        public List<Object> NewValues
        {
            get { return m_NewValues; }
        }
    }
}
