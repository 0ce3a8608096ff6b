/*
 * Process-wide type registry shared by every kernel and locator, because its dictionary is static.
 * Bind maps a type to an implementation type, which Get creates anew on each call. BindSingleton
 * maps a type to one object, which Get returns as is. Binding the same type again replaces the
 * earlier entry.
 */
using System;
using System.Collections.Generic;

namespace Cybevex.QAWizard.Design
{
    static class BasicIoc
    {
        private static Dictionary<Type, Object> m_Container = new Dictionary<Type, object>();

        public static void Bind(Type from, Type to)
        {
            if (m_Container.ContainsKey(from))
            {
                m_Container[from] = to;
            }
            else
            {
                m_Container.Add(from, to);
            }
        }

        public static void BindSingleton(Type from, object to)
        {
            if (m_Container.ContainsKey(from))
            {
                m_Container[from] = to;
            }
            else
            {
                m_Container.Add(from, to);
            }
        }

        public static object Get(Type from)
        {
            // Asking for a type that was never bound makes the dictionary indexer throw
            // KeyNotFoundException.
            object result = m_Container[from];

            if (result is Type)
            {
                // The bound type needs a public parameterless constructor for this to succeed.
                return Activator.CreateInstance((Type)result);
            }

            return result;
        }
    }
}
