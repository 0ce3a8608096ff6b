/*
 * Service locator that answers every request from the shared static registry. The constructor runs
 * the kernel's Load first, so the bindings exist before any lookup. The key is ignored, and an
 * all-instances lookup returns exactly one resolved object.
 */
using Microsoft.Practices.ServiceLocation;
using System;
using System.Collections.Generic;

namespace Cybevex.QAWizard.Design
{
    public class BasicIocLocator : ServiceLocatorImplBase
    {
        private readonly BasicIocKernel m_Kernel;

        public BasicIocLocator(BasicIocKernel kernel)
        {
            m_Kernel = kernel;
            m_Kernel.Load();
        }

        protected override IEnumerable<object> DoGetAllInstances(Type serviceType)
        {
            return new object[] { BasicIoc.Get(serviceType) };
        }

        protected override object DoGetInstance(Type serviceType, string key)
        {
            return BasicIoc.Get(serviceType);
        }
    }
}
