using System;
using System.Linq;
using System.Web.Mvc;
using System.Xml.XPath;

namespace Cybevex.Produce
{
    /// <summary>
    /// Model binder based on wizard session.
    /// </summary>
    public class SessionBinder : IModelBinder
    {
        /// <summary>
        /// Binds the model to the wizard session
        /// </summary>
        /// <param name="controllerContext">The controller context.</param>
        /// <param name="bindingContext">The binding context.</param>
        /// <returns>
        /// Returns the model from the wizard session.
        /// </returns>
        /// <exception cref="System.ArgumentNullException">bindingContext</exception>
        public object BindModel(ControllerContext controllerContext, ModelBindingContext bindingContext)
        {
            // bindingContext is not otherwise used; the check keeps the usual binder contract.
            if (bindingContext == null)
            {
                throw new ArgumentNullException("bindingContext");
            }

            // The wizard is found by the LogGuid query value; a missing LogGuid passes null to the
            // store.
            return WizardStore.GetWizardSession(controllerContext.HttpContext.Session, controllerContext.HttpContext.Request.QueryString["LogGuid"]);
        }
    }
}
