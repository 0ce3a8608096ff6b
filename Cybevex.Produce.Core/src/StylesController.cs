/*
 * Serves stylesheets to authorized users: the tenant skin of the current business unit, or the
 * skin of a project group given by GUID. Both actions ask SkinController for the skin and can
 * bypass its cache. They return the skin's CSS as text/css, or an empty stylesheet when the skin
 * has none.
 */
using Cybevex.Controller;
using Talrarix.MvcControllers;
using System;
using System.Web.Mvc;

namespace Cybevex.Produce
{
    [Authorize]
    public class StylesController : System.Web.Mvc.Controller
    {
        public ActionResult Skin(bool byPassCache = false)
        {
            var content = GetMasterCss(byPassCache);
            return Content(content, "text/css");
        }

        public ActionResult ProjectSkin(string id = "00000000-0000-0000-0000-000000000000", bool byPassCache = false)
        {
            // new Guid throws FormatException when id is not a well-formed GUID string.
            var content = GetProjectCss(new Guid(id), byPassCache);
            return Content(content, "text/css");
        }

        private static string GetMasterCss(bool byPassCache)
        {
            var skin = SkinController.GetTenantSkin(UserSettings.BusinessUnit, byPassCache, true);

            return skin.HasCss ? skin.Css : string.Empty;
        }

        private static string GetProjectCss(Guid id, bool byPasssCache)
        {
            var skin = SkinController.GetProjectGroupSkin(id, byPasssCache);

            return skin.HasCss ? skin.Css : string.Empty;
        }
    }
}
