/*
 * Declares three data holders. One is a summary row for a single answer file. One holds the
 * parameters of a Q&A page, including the wizard session and its answer files. One holds the route
 * flags for rendering a page, such as scrolling to top and logging.
 */
using System;
using System.Collections.Generic;
using Talrarix.ViewModel;
using Cybevex.QAWizard;

namespace Cybevex.ViewModel.Core
{
    public class AnswerFileViewModel
    {
        public int Id { get; set; }
        /// <summary>
        /// RunDate is held as a string, not as a DateTime.
        /// </summary>
        public string RunDate { get; set; }
        public bool InProgress { get; set; }
        public string Description { get; set; }

        public AnswerFileViewModel()
        { }
    }

    public class QAViewModel : ViewModelBase
    {
        #region Parameter Properties

        public Guid ProjectGroupGuid { get; set; }
        public WizardSession Wizard { get; set; }
        public string QueryString { get; set; }
        public bool IsWizardMode { get; set; }
        public bool IsPortal { get; set; }
        public bool IsPortalSave { get; set; }
        public List<AnswerFileViewModel> AnswerFiles { get; set; }
        
        #endregion
    }

    public class RenderPageRouteData
    {
        public Guid LogGuid { get; set; }

        public bool ScrollToTop
        {
            get;
            set;
        }
        public bool LogRenderPage { get; set; }
    }
}
