using System.Web;
using System.Web.Mvc;

namespace Cybevex.Produce
{
    /// <summary>
    /// A validation wizard binder. Adds validation behaviour to the standard wizard binder.
    /// </summary>
    public class ValidatingWizardBinder : WizardBinder
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="ValidatingWizardBinder" /> class.
        /// </summary>
        public ValidatingWizardBinder()
        {
            // Set in the constructor so every instance validates the wizard when binding.
            ValidateWizard = true;
        }
    }
}
