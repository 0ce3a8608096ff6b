/*
 * Reports whether the current request is exporting this repeated section, judged from the request
 * URL and posted form fields.
 */
using System;
using Cybevex.QAWizard;
using System.Web;
using Cybevex.ViewModel.Core;

namespace Cybevex.Produce
{
    public class SectionRepeatingViewModel : SectionRepeatingLayoutViewModel
    {
        #region Constructors
        public SectionRepeatingViewModel(QAWizard.Section sectionModel)
            : base(sectionModel)
        {
        }
        #endregion

        #region Methods
        public override bool IsExporting()
        {
            // The URL must contain exportSection, the posted objectId must parse as this section's
            // Guid (new Guid throws otherwise), and the section must be repeated.
            if(HttpContext.Current.Request.RawUrl.Contains("exportSection") && Section.SectionGuid == new Guid(HttpContext.Current.Request.Form["objectId"]) && Section.SectionModel.IsRepeated)
            {
                // A section with a repeat parent matches only when the posted repeatPath equals
                // that parent's RepeatPath(); without a parent, the checks above are enough.
                if(Section.LayoutRepeatParent == null || Section.LayoutRepeatParent.RepeatPath() == HttpContext.Current.Request.Form["repeatPath"])
                {
                    return true;
                }
            }
            return false;
        }
        #endregion
    }
}
