/*
 * Builds a list of CSS styles from the children of the "Styles" configuration section, keeping
 * only entries that match both the given business unit and the appliesTo value.
 */
using Cybevex.Model;
using Microsoft.Extensions.Configuration;
using Microsoft.Practices.ServiceLocation;
using System;
using System.Collections.Generic;

namespace Cybevex.Controller
{
    public class WebCssStyleController
    {
        public static List<CssStyle> GetCssStyles(Guid businessUnitGuid, string appliesTo)
        {
            var output = new List<CssStyle>();

            var config = ServiceLocator.Current.GetInstance<IConfigurationRoot>();
            string appName = null;
            string setAppliesTo = null;

            foreach (var css in config.GetSection("Styles").GetChildren())
            {
                appName = null;
                setAppliesTo = null;

                appName = css["businessunitguid"];
                setAppliesTo = css["appliesto"];

                // An entry with an empty businessunitguid applies to every unit. Otherwise the
                // match is a case-insensitive substring test, so one entry can list several guids.
                if (string.IsNullOrEmpty(appName)
                    || appName.ToUpper().Contains(businessUnitGuid.ToString().ToUpper()))
                {
                    // This test is a case-sensitive substring match. For example, "login,home"
                    // matches an appliesTo of "home", and an empty setting matches anything.
                    if (string.IsNullOrEmpty(setAppliesTo)
                        || setAppliesTo.Contains(appliesTo))
                    {
                        var cssStyle = new CssStyle();
                        // The configuration child's key becomes the style name, and its "class"
                        // value becomes the web class.
                        cssStyle.CssName = css.Key;
                        cssStyle.WebClass = css["class"];

                        output.Add(cssStyle);
                    }
                }
            }

            return output;        
        }
    }
}
