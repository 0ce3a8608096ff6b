using Cybevex.Controller;
using Cybevex.Model;
using System;
using System.Net;
using System.Net.Http;
using System.Security.Claims;
using System.Web;
using System.Web.Http.Controllers;
using System.Web.Http.Filters;

namespace Cybevex.ApiControllers.Common
{
    /// <summary>
    /// Validates currently logged user has access to certain API functionalities by verifying the presence of a specified license based on the module ID.
    /// </summary>
    /// <remarks>
    /// This class inherits from ActionFilterAttribute, which allows it to participate in the request processing pipeline before and after the action method executes.
    /// </remarks>
    public class LicenseCheckAttribute : ActionFilterAttribute
    {
        private CybevexModule m_ModuleId;

        /// <summary>
        /// Intializes a new instance of the LicenseCheckAttribute
        /// </summary>
        /// <param name="moduleId">The module ID to check license for.</param>
        public LicenseCheckAttribute(CybevexModule moduleId)
        {
            m_ModuleId = moduleId;
        }

        /// <summary>
        /// Executes before the action method is called.
        /// </summary>
        /// <param name="actionContext">The action context.</param>
        public override void OnActionExecuting(HttpActionContext actionContext)
        {
            // Reads the BusinessUnit claim, so the principal must already be set when this runs;
            // without that claim this line throws.
            Guid businessUnit = UserSettings.BusinessUnit;
            if (!LicenseController.HasModule(businessUnit, m_ModuleId))
            {
                // Setting Response short-circuits the request: the action never runs and the
                // client receives 403 with a plain-text reason.
                actionContext.Response = new HttpResponseMessage(HttpStatusCode.Forbidden) { Content = new StringContent("Unlicensed " + GetModuleName(m_ModuleId) + " module") };
            }
        }

        /// <summary>
        /// Returns friendly names of modules
        /// </summary>
        private string GetModuleName(CybevexModule m_ModuleId)
        {
            switch (m_ModuleId)
            {
                case CybevexModule.Analytics:
                    return "Analytics";
                case CybevexModule.Workflow:
                    return "Workflow";
                default:
                    // A module without a friendly name gives the text "Unlicensed  module", with
                    // no name between the words.
                    return string.Empty;
            }
        }
    }
}
