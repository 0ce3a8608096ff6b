/*
 * Base for binding modules. A subclass registers its mappings in Load, and Bind and BindSingleton
 * forward them to the shared static registry.
 */
using System;
using System.Linq;

namespace Cybevex.QAWizard.Design
{
    public abstract class BasicIocKernel
    {
        public abstract void Load();

        public void Bind(Type from, Type to)
        {
            BasicIoc.Bind(from, to);
        }

        public void BindSingleton(Type from, object to)
        {
            BasicIoc.BindSingleton(from, to);
        }
    }
}
