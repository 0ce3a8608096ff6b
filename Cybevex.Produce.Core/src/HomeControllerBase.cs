/*
 * Abstract controller declaring one GET action under DuplicateLoginCheck, which subclasses must
 * implement.
 */
using System;
using System.Web.Mvc;

namespace Cybevex.Produce
{
    public abstract class HomeControllerBase : System.Web.Mvc.Controller
    {
        [HttpGet]
        [DuplicateLoginCheck]
        public abstract ActionResult GoToProject(Guid projectGroupGuid, Guid? logguid, string portal, string portalSave, string wizardMode);
    }
}
