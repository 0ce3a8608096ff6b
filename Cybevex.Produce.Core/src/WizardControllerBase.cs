using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using System.Web;
using System.Web.Mvc;
using Cybevex.Common;
using Cybevex.Model;
using Cybevex.Model.Api;
using Cybevex.Produce.Resources;
using Cybevex.QAWizard;
using Cybevex.ViewModel.Core;
using Cybevex.ViewModel.Core.ServiceModule;
using Microsoft.Practices.ServiceLocation;
using Newtonsoft.Json;

using Action = Cybevex.QAWizard.Action;
using IDataService = Cybevex.QAWizard.Design.IDataService;
using Page = Cybevex.QAWizard.Page;
using Section = Cybevex.QAWizard.Section;
using ActionResult = System.Web.Mvc.ActionResult;

namespace Cybevex.Produce
{
    /// <summary>
    /// Provides common Wizard functions for use by the different
    /// interface methods currently StateTokens and API.
    /// </summary>
    public abstract class WizardControllerBase : System.Web.Mvc.Controller
    {
        #region " Constants "

        /// <summary>
        /// Sentinel repeat index for a page that is not repeated. ActivatePage uses it to choose
        /// whole-page validation, and the page list uses it for normal pages and the finish entry.
        /// </summary>
        private const int NORMAL_PAGE = -1;
        /// <summary>
        /// Repeat index the navigation pane gives to the heading entry of a repeated page, so the
        /// client can tell the heading apart from its rows, which use indexes 0 and up.
        /// </summary>
        private const int REPEAT_PAGE_HEADING = -2;

        #endregion

        /// <summary>
        /// Base version of the Index REST API.
        /// </summary>
        /// <param name="id">Controller ID.</param>
        /// <returns>MVC ActionResult.</returns>
        public abstract ActionResult Index(Guid id);

        /// <summary>
        /// Base version of the QA REST API.
        /// </summary>
        /// <param name="id">Controller ID.</param>
        /// <param name="answerFileId">Database ID of the answer file to load.</param>
        /// <param name="answerFileGuid">GUID of the answer file to load.</param>
        /// <param name="logGuid">Log GUID of the run session to resume (for abandoned sessions).</param>
        /// <param name="prepared">True if qnaire is prepared.</param>
        /// <param name="workflowId">ID of the Workflow.</param>
        /// <param name="runId">ID of the current Workflow run.</param>
        /// <param name="resetRunId">Indicates whether the run ID should reset.</param>
        /// <param name="readMode">Read only mode.</param>
        /// <param name="pg">Page ID or name.</param>
        /// <returns>MVC ActionResult.</returns>
        public abstract Task<ActionResult> QA(Guid id, int? answerFileId, Guid? answerFileGuid, Guid? logGuid, bool? prepared, Guid? workflowId, Guid? runId, bool? resetRunId, bool? readMode, string pg);

        /// <summary>Check that user account is authorised to access this content.</summary>
        protected abstract ActionResult CheckWizardState(WizardSession wiz, bool abortedCheck = false);

        /// <summary>Allow extensions to update and save state.</summary>
        /// <param name="wizard">Wizard session.</param>
        /// <param name="newPageIndex">Navigating to page index.</param>
        /// <param name="newPageRepeatIndex">Navigating to repeat index.</param>
        protected abstract void RunStateExtensionsPrePageNav(WizardSession wizard, int newPageIndex, int newPageRepeatIndex);

        /// <summary>Render the page using Wizard API (REST).</summary>
        /// <param name="routeData">Route data for render page.</param>
        /// <returns>MVC ActionResult.</returns>
        public abstract ActionResult RenderPage(RenderPageRouteData routeData);

        /// <summary>Check to see if State Providers will override page navigation.</summary>
        /// <param name="model">Page view model.</param>
        /// <param name="wizard">Wizard session.</param>
        /// <param name="useStandardSave">Output flag.</param>
        protected abstract void GetStateExtensionUI(PageViewModel model, WizardSession wizard, out bool useStandardSave);

        /// <summary>
        /// Creates a page view model.
        /// </summary>
        /// <param name="wizard">Wizard session.</param>
        /// <returns>Page view model.</returns>
        protected abstract PageViewModel CreatePageViewModel(WizardSession wizard);

        /// <summary>
        /// Set up information about what will happen when its sent to display.
        /// </summary>
        /// <param name="model">Page view model to apply to.</param>
        /// <param name="nextStateTransition">The selected option for the next state.</param>
        protected abstract void SetSendToDisplayInformation(PageViewModel model, StateTransition nextStateTransition);

        /// <summary>Set up user interaction logging.</summary>
        /// <param name="logRenderPage">Page rendered or not.</param>
        /// <param name="wizard">Wizard session.</param>
        /// <param name="pageName">Name of the page.</param>
        protected abstract void LogInteractionPageFocus(bool logRenderPage, WizardSession wizard, string pageName);

        /// <summary>Processing to run before navigating away from a page.</summary>
        /// <param name="wizard">Wizard session.</param>
        /// <param name="newPageIndex">Navigating to page index.</param>
        /// <param name="newPageRepeatIndex">Navigating to repeat index.</param>
        protected abstract void NotifiyStateProviderPrePageNav(WizardSession wizard, int newPageIndex, int newPageRepeatIndex);

        /// <summary>Notify state providers when navigating to a previous page.</summary>
        /// <param name="wizard">Wizard session.</param>
        /// <param name="currentPageIndex">Origin page index.</param>
        /// <param name="newPageIndex">Destination page index.</param>
        protected abstract void StateProvidersPreviousPage(WizardSession wizard, int currentPageIndex, int newPageIndex);

        /// <summary>Notify state providers when navigating to a next page.</summary>
        /// <param name="wizard">Wizard session.</param>
        /// <param name="currentPageIndex">Origin page index.</param>
        /// <param name="newPageIndex">Destination page index.</param>
        protected abstract void StateProvidersNextPage(WizardSession wizard, int currentPageIndex, int newPageIndex);

        /// <summary>Save the answer file</summary>
        /// <param name="wizard">Wizard session.</param>
        /// <param name="hidSaveDescription">Answer file description.</param>
        /// <param name="hidSavedInProgress">Answer file Guid.</param>
        /// <param name="hidReassignEmail">An email to assign the task to.</param>
        /// <param name="hidReassignName">The name of the user to reassign the task to.</param>
        /// <param name="autoSave">If this is not explicitly specified as a save action from wizard.</param>
        /// <returns>Render options to be applied to the server render post.</returns>
        protected abstract RenderOptions Save(WizardSession wizard, string hidSaveDescription, Guid? hidSavedInProgress, string hidReassignEmail, string hidReassignName, bool autoSave);

        /// <summary>
        /// Runs all actions in a group.
        /// </summary>
        /// <param name="wizard">Current wizard session.</param>
        /// <param name="custAction">"ObjectId_groupName"</param>
        /// <returns>Action result</returns>
        public abstract Task<ActionResult> RunActionsAsync([ModelBinder(typeof(WizardBinder))] WizardSession wizard, string custAction);

        /// <summary>
        /// Navigate to the next page of the document from the client side.
        /// </summary>
        /// <param name="wizard">The wizard user state.</param>
        /// <returns>A partial view result.</returns>
        [HttpPostOrRedirect]
        [DuplicateLoginCheck]
        [AdHocLoginCheck]
        public ActionResult AddPage([ModelBinder(typeof(WizardBinder))] WizardSession wizard)
        {
            // Every state-changing action starts with this check. A non-null result means the
            // session must not be touched, and that result is returned as-is.
            ActionResult redirectResult = CheckWizardState(wizard);
            if (redirectResult != null)
            {
                return redirectResult;
            }

            // The page index is captured before validation and notification so the same page is
            // used for the new instance, even if a provider changes the current index.
            int startPageIndex = wizard.CurrentPageIndex;

            // A repeat may only be added once the current instance passes validation. On failure
            // the page is re-rendered in place without scrolling, so the user sees the errors.
            if (ValidatePage(wizard, false) == false)
            {
                return RenderCurrentPage(wizard, new RenderOptions() { IsPageNav = true, ScrollToTop = false });
            }
            // Providers are told about the target instance before it exists. The new instance will
            // sit directly after the current one, at current + 1.
            NotifiyStateProviderPrePageNav(wizard, startPageIndex, wizard.CurrentPageRepeatIndex + 1);

            // The new instance is inserted right after the current row, not at the end. For
            // example, with rows 0..3 and current row 1, the new row becomes index 2, and the old
            // rows 2 and 3 shift to 3 and 4.
            wizard.Pages[startPageIndex].AddRepeatedInstance(wizard.CurrentPageRepeatIndex + 1);
            // The session moves onto the newly inserted instance, so it keeps matching the index
            // used above.
            wizard.CurrentPageRepeatIndex++;

            LogInteractionPageFocus(true, wizard, wizard.Pages[wizard.CurrentPageIndex].PageModel.Name);
            return RenderCurrentPage(wizard, new RenderOptions() { IsPageNav = true });
        }

        /// <summary>Delete the current repeated page but only if minimum is not reached.</summary>
        /// <param name="wizard">The wizard user state.</param>
        /// <returns>A rendered page.</returns>
        [HttpPostOrRedirect]
        [DuplicateLoginCheck]
        [AdHocLoginCheck]
        public ActionResult DeletePage([ModelBinder(typeof(WizardBinder))] WizardSession wizard)
        {
            ActionResult redirectResult = CheckWizardState(wizard);
            if (redirectResult != null)
            {
                return redirectResult;
            }

            int startPageIndex = wizard.CurrentPageIndex;
            // This defaults to staying on the same index, which after removal holds the row that
            // followed the deleted one.
            int gotoRepeatIndex = wizard.CurrentPageRepeatIndex;

            // When the deleted row is the last one, the same index would point past the end. For
            // example, with 3 rows and current row 2, the session moves to row 1. If the page has
            // a single row this gives -1.
            if (wizard.CurrentPageRepeatIndex == wizard.Pages[startPageIndex].Rows.Count - 1)
            {
                // When deleting the last repeated page of the document, always navigate to the new last page.
                gotoRepeatIndex--;
            }

            // Providers are notified with the destination before the row is removed, while the row
            // being left still exists.
            NotifiyStateProviderPrePageNav(wizard, startPageIndex, gotoRepeatIndex);

            // The row is removed at the original current index. The session index is reassigned
            // only afterwards, so the removal never targets the destination row.
            wizard.Pages[startPageIndex].RemoveRepeatedInstance(wizard.CurrentPageRepeatIndex);
            wizard.CurrentPageRepeatIndex = gotoRepeatIndex;

            LogInteractionPageFocus(true, wizard, wizard.Pages[wizard.CurrentPageIndex].PageModel.Name);
            return RenderCurrentPage(wizard, new RenderOptions() { IsPageNav = true });
        }

        /// <summary>
        /// Copies the child fragment repeated instance forward try to the next possible repeated instance.
        /// </summary>
        /// <param name="wizard">The wizard user state.</param>
        /// <returns>A view create from RenderCurrentPage.</returns>
        [HttpPostOrRedirect]
        [DuplicateLoginCheck]
        [AdHocLoginCheck]
        public ActionResult FillDownPage([ModelBinder(typeof(WizardBinder))] WizardSession wizard)
        {
            ActionResult redirectResult = CheckWizardState(wizard);
            if (redirectResult != null)
            {
                return redirectResult;
            }

            var startPageIndex = wizard.CurrentPageIndex;

            // Copying needs the source instance to be valid first, the same rule as AddPage.
            if (ValidatePage(wizard, false) == false)
            {
                return RenderCurrentPage(wizard, new RenderOptions() { IsPageNav = true, ScrollToTop = false });
            }
            LogInteractionPageFocus(true, wizard, wizard.Pages[wizard.CurrentPageIndex].PageModel.Name);

            // CopyRepeatedInstance appends the copy. Because of that, the next line moves the
            // session to the last row instead of to current + 1.
            wizard.Pages[startPageIndex].CopyRepeatedInstance(wizard.CurrentPageRepeatIndex);
            wizard.CurrentPageRepeatIndex = wizard.Pages[startPageIndex].Rows.Count - 1;
            return RenderCurrentPage(wizard, new RenderOptions() { IsPageNav = true });
        }

        /// <summary>
        /// Reloads the current page (validation and updates the answers from the client side) without changing the page.
        /// </summary>
        /// <param name="wizard">The wizard user state.</param>
        /// <param name="liveRefresh">Hard reload of caches?</param>
        /// <returns>A renderd page.</returns>
        [HttpPostOrRedirect]
        [DuplicateLoginCheck]
        [AdHocLoginCheck]
        public virtual ActionResult ReloadPage([ModelBinder(typeof(WizardBinder))] WizardSession wizard, bool? liveRefresh)
        {
            ActionResult redirectResult = CheckWizardState(wizard, false);
            if (redirectResult != null)
            {
                return redirectResult;
            }

            // A live refresh drops every cached data source on the current page, across all rows
            // and children, so lookups re-query on this render.
            if (liveRefresh.HasValue && liveRefresh.Value)
            {
                foreach (Question question in wizard.Pages[wizard.CurrentPageIndex].GetAllChildQuestions())
                {
                    if (question is DatasourceQuestion)
                    {
                        ((DatasourceQuestion)question).DataSource.ClearCacheAndExpectChange();
                    }
                }
            }

            // A non-empty hidNextGroup means the user clicked an entry in the navigation pane.
            // Otherwise this is a plain in-place refresh of the current page.
            if (!string.IsNullOrEmpty(Request.Form["hidNextGroup"]))
            {
                #region " Drilldown "
                {
                    int pageIndex = wizard.CurrentPageIndex;
                    // Jumping by page GUID always lands on the first instance of the page.
                    int repeatIndex = 0;

                    string objId = Request.Form["hidNextGroup"];
                    // A 36-character value is parsed as a hyphenated GUID string. Any shorter
                    // value is read as a numeric page index with a separate repeat index.
                    if (objId.Length == 36)
                    {
                        // It's a page GUID
                        Guid docXmlGuid = new Guid(objId);
                        repeatIndex = 0;

                        // If no page matches the GUID, pageIndex keeps the current page index, so
                        // the jump becomes a reload of the current page.
                        for (int i = 0; i < wizard.Pages.Count; i++)
                        {
                            if (wizard.Pages[i].PageGuid == docXmlGuid)
                            {
                                pageIndex = i;
                                break;
                            }
                        }
                    }
                    else
                    {
                        // The numeric form may be Pages.Count, which targets the finish page. The
                        // repeat index can be -1 or -2 from the pane entries, and RenderPage
                        // treats these as the first row.
                        pageIndex = Convert.ToInt32(objId);
                        repeatIndex = Convert.ToInt32(Request.Form["hidNextRepeatIndex"]);
                    }

                    // State extensions run before the autosave below, so any changes they make are
                    // included in what gets saved.
                    RunStateExtensionsPrePageNav(wizard, pageIndex, repeatIndex);

                    var options = new RenderOptions();
                    int jumpdownPageIndex = pageIndex;
                    // For the finish page, the save is attributed to the last real page. For
                    // example, with 5 pages a jump to index 5 saves as page 4.
                    if (pageIndex == wizard.Pages.Count)
                    {
                        jumpdownPageIndex = pageIndex - 1;
                    }
                    // Autosave is skipped when the target would be before the first page or when
                    // the session is read-only. In either case the default options are used.
                    if (jumpdownPageIndex >= 0 && wizard.ReadOnly == false)
                    {
                        options = Save(wizard, string.Empty, wizard.InProgressAnswerFileGuid, string.Empty, string.Empty, true);
                    }

                    // These flags are set after Save because Save returns a new options object,
                    // and any values set earlier would be lost.
                    options.IsPageNav = true;
                    options.LogRenderPage = true;
                    options.ScrollToTop = false;
                    return RenderPage(wizard, pageIndex, repeatIndex, false, wizard.ProjectLog, options);
                }
                #endregion
            }
            else
            {
                // The page counts as a navigation, and so refreshes validation state in the pane,
                // only when the client asked for validation through hidValidate.
                return RenderCurrentPage(wizard, new RenderOptions() { IsPageNav = !string.IsNullOrEmpty(Request.Form["hidValidate"]), ScrollToTop = false });
            }
        }

        /// <summary>
        /// Navigates the the next page of the document from the client side.
        /// </summary>
        /// <param name="wizard">The wizard user state.</param>
        /// <returns>A rendered page.</returns>
        [HttpPostOrRedirect]
        [DuplicateLoginCheck]
        [AdHocLoginCheck]
        public ActionResult NextPage([ModelBinder(typeof(WizardBinder))] WizardSession wizard)
        {
            // Passing true for abortedCheck on navigation differs from the add, copy and delete
            // actions, which use the default of false.
            ActionResult redirectResult = CheckWizardState(wizard, true);
            if (redirectResult != null)
            {
                return redirectResult;
            }

            int startPageIndex = wizard.CurrentPageIndex;
            ActionResult result;

            // Call Validate with onlyAttemptedRow = true.
            if (ValidatePage(wizard, true) == false)
            {
                // On failure the view model is built directly so ValidationSetFocus can be set,
                // which lets the client focus the first invalid field. Interaction logging is off
                // because the page did not change.
                var renderModel = CreatePageViewModel(wizard);
                renderModel.ValidationSetFocus = true;
                result = RenderCurrentPage(renderModel, new RenderOptions() { IsPageNav = true, LogRenderPage = false, ScrollToTop = false });
            }
            else
            {
                // The next page is resolved and providers are notified even when the move will
                // only go to the next row of the same repeated page.
                int nextPage = wizard.NextPage(startPageIndex);
                StateProvidersNextPage(wizard, startPageIndex, nextPage);

                // A repeated page steps through its rows before leaving the page. For example,
                // with 3 rows, Next from row 0 goes to row 1 and from row 2 goes to the next page.
                if (wizard.Pages[startPageIndex].PageModel.IsRepeated &&
                    wizard.CurrentPageRepeatIndex < wizard.Pages[startPageIndex].Rows.Count - 1)
                {
                    result = ActivatePage(wizard, startPageIndex, wizard.CurrentPageRepeatIndex + 1, false, true);
                }
                else
                {
                    // Having no further visible page means the finish page, which is addressed as
                    // Pages.Count.
                    if (nextPage == -1)
                    {
                        nextPage = wizard.Pages.Count;
                    }
                    result = ActivatePage(wizard, nextPage, false, true);
                }
            }

            return result;
        }


        /// <summary>
        /// Navigates the the previous page of the document from the client side.
        /// </summary>
        /// <param name="wizard">The wizard user state.</param>
        /// <returns>Rendered page.</returns>
        [HttpPostOrRedirect]
        [DuplicateLoginCheck]
        [AdHocLoginCheck]
        public ActionResult PreviousPage([ModelBinder(typeof(WizardBinder))] WizardSession wizard)
        {
            ActionResult redirectResult = CheckWizardState(wizard, true);
            if (redirectResult != null)
            {
                return redirectResult;
            }

            // startPage can equal Pages.Count when leaving the finish page. The count check below
            // guards the Pages lookup for that case.
            int startPage = wizard.CurrentPageIndex;
            int prevPage = wizard.PreviousPage(startPage);
            ActionResult result = null;

            StateProvidersPreviousPage(wizard, startPage, prevPage);

            // Roll repeat back first.
            if (wizard.Pages.Count > startPage && wizard.Pages[startPage].PageModel.IsRepeated &&
                wizard.CurrentPageRepeatIndex > 0)
            {
                // This steps back one row within the same repeated page before moving to an
                // earlier page.
                result = ActivatePage(wizard, startPage, wizard.CurrentPageRepeatIndex - 1, false, true);
            }
            else
            {
                // prevPage is recomputed here after the providers were notified.
                prevPage = wizard.PreviousPage(startPage);
                // On the first page, with no earlier visible page, no page is activated and the
                // result stays null.
                if (prevPage > -1)
                {
                    result = ActivatePage(wizard, prevPage, false, true);
                }
            }

            return result;
        }

        /// <summary>
        /// Adds a row to an editable section.
        /// </summary>
        /// <param name="wizard">The wizard user state.</param>
        /// <param name="fragmentGuid">The wizard fragment guid containing the editable table.</param>
        /// <param name="objectId">The objectid of the editable table.</param>
        /// <param name="repeatPath">Path from root to the editable table.</param>
        /// <returns>A reloaded page.</returns>
        [HttpPostOrRedirect]
        [DuplicateLoginCheck]
        [AdHocLoginCheck]
        public ActionResult AddSectionRow([ModelBinder(typeof(WizardBinder))] WizardSession wizard, Guid fragmentGuid, Guid objectId, string repeatPath)
        {
            ActionResult redirectResult = CheckWizardState(wizard);
            if (redirectResult != null)
            {
                return redirectResult;
            }
            // The section is looked up inside the current page instance, so the same table on
            // other repeat rows is not affected.
            Section section = (Section)wizard.Pages[wizard.CurrentPageIndex].Rows[wizard.CurrentPageRepeatIndex].FindChildObjectDeep(fragmentGuid, objectId);
            // A section nested inside a repeating layout is resolved to the concrete instance
            // named by repeatPath. This is a comma-separated path that comes from the client.
            if (section.LayoutRepeatParent != null)
            {
                section = (Section)section.WizardFragment.GetRepeatPathNode(section, repeatPath.Split(','));
            }

            // New table rows are always appended at the end, at index Rows.Count.
            section.AddRepeatedInstance(section.Rows.Count);

            // Row edits are not page navigations. The pane is rebuilt without validation, and the
            // scroll position is kept.
            return RenderCurrentPage(wizard, new RenderOptions() { IsPageNav = false, ScrollToTop = false });
        }

        /// <summary>
        /// Fills down a row in an editable section.
        /// </summary>
        /// <param name="wizard">The wizard user state.</param>
        /// <param name="fragmentGuid">The wizard fragment guid containing the editable table.</param>
        /// <param name="objectId">The objectid of the editable table.</param>
        /// <param name="repeatPath">Path from root to the editable table.</param>
        /// <returns>A reloaded page.</returns>
        [HttpPostOrRedirect]
        [DuplicateLoginCheck]
        [AdHocLoginCheck]
        public ActionResult FillDown([ModelBinder(typeof(WizardBinder))] WizardSession wizard, Guid fragmentGuid, Guid objectId, string repeatPath)
        {
            ActionResult redirectResult = CheckWizardState(wizard);
            if (redirectResult != null)
            {
                return redirectResult;
            }

            Section section = (Section)wizard.Pages[wizard.CurrentPageIndex].Rows[wizard.CurrentPageRepeatIndex].FindChildObjectDeep(fragmentGuid, objectId);
            if (section.LayoutRepeatParent != null)
            {
                section = (Section)section.WizardFragment.GetRepeatPathNode(section, repeatPath.Split(','));
            }

            // An empty table has nothing to copy, so fill-down falls back to adding a blank first
            // row.
            if (section.Rows.Count == 0)
            {
                section.AddRepeatedInstance(section.Rows.Count);
            }
            else
            {
                // The last row is copied, and the copy becomes the new last row.
                section.CopyRepeatedInstance(section.Rows.Count - 1);
            }

            return RenderCurrentPage(wizard, new RenderOptions() { IsPageNav = false, ScrollToTop = false });
        }

        /// <summary>
        /// Delete 1 or more editable rows from a section.
        /// </summary>
        /// <param name="wizard">The wizard user state.</param>
        /// <param name="fragmentGuid">The wizard fragment guid containing the editable table.</param>
        /// <param name="objectId">The objectid of the editable table.</param>
        /// <param name="repeatPath">Path from root to the editable table.</param>
        /// <returns>A reloaded page.</returns>
        [HttpPostOrRedirect]
        [DuplicateLoginCheck]
        [AdHocLoginCheck]
        public ActionResult DeleteSectionRow([ModelBinder(typeof(WizardBinder))] WizardSession wizard, Guid fragmentGuid, Guid objectId, string repeatPath)
        {
            ActionResult redirectResult = CheckWizardState(wizard);
            if (redirectResult != null)
            {
                return redirectResult;
            }

            Section section = (Section)wizard.Pages[wizard.CurrentPageIndex].Rows[wizard.CurrentPageRepeatIndex].FindChildObjectDeep(fragmentGuid, objectId);
            if (section.LayoutRepeatParent != null)
            {
                section = (Section)section.WizardFragment.GetRepeatPathNode(section, repeatPath.Split(','));
            }

            // The checkboxes post their selected row indexes as a single comma-separated form
            // value, for example "0,2,3".
            string selectedOptions = Request.Form[IdHelper.IdFor(section) + "_chkSelect"];
            if (!string.IsNullOrEmpty(selectedOptions))
            {
                string[] items = selectedOptions.Split(',');
                // Rows are removed from the last listed index to the first. With ascending indexes
                // such as "0,2,3", rows 3, 2 and then 0 are removed, so each removal leaves the
                // lower indexes still pointing at the intended rows.
                for (int i = items.Length - 1; i >= 0; i--)
                {
                    section.RemoveRepeatedInstance(Convert.ToInt32(items[i]));
                }
            }

            return RenderCurrentPage(wizard, new RenderOptions() { IsPageNav = false, ScrollToTop = false });
        }

        /// <summary>
        /// Overload for entering a page without a specific row. A repeated page opens at row 0, and
        /// any other page, including the finish page at Pages.Count, uses NORMAL_PAGE.
        /// </summary>
        private ActionResult ActivatePage(WizardSession wizard, int pageIndex, bool validate, bool logRenderPage)
        {
            // Start at the first row of a repeated page.
            if (pageIndex < wizard.Pages.Count && wizard.Pages[pageIndex].PageModel.IsRepeated)
            {
                // The Pages.Count guard in the condition above keeps the finish page out of the
                // repeated branch.
                return ActivatePage(wizard, pageIndex, 0 , validate, logRenderPage);
            }
            else
            {
                return ActivatePage(wizard, pageIndex, NORMAL_PAGE, validate, logRenderPage);
            }
        }

        /// <summary>
        /// This sets the session position, autosaves unless the session is read-only, and renders.
        /// Validation of the target runs only when requested and only for real pages.
        /// </summary>
        private ActionResult ActivatePage(WizardSession wizard, int pageIndex, int repeatIndex, bool validate, bool logRenderPage)
        {
            RenderOptions options = new RenderOptions();

            // The target page can be Pages.Count, the finish page, which has no Page object to
            // validate.
            if (validate == true && pageIndex < wizard.Pages.Count)
            {
                if (repeatIndex == NORMAL_PAGE)
                {
                    wizard.Pages[pageIndex].Validate(true);
                }
                else if (wizard.Pages[pageIndex].PageModel.IsRepeated)
                {
                    // Validate last row as if next button pressed
                    wizard.Pages[pageIndex].Validate(repeatIndex, false, true);
                }
            }

            // The index is assigned before the save so that Save sees the destination page as
            // current.
            wizard.CurrentPageIndex = pageIndex;
            
            // Set requested row as current.
            if (pageIndex < wizard.Pages.Count && wizard.Pages[pageIndex].PageModel.IsRepeated)
            {
                wizard.CurrentPageRepeatIndex = repeatIndex;
            }
            else
            {
                // Non-repeated pages always use the first row.
                wizard.CurrentPageRepeatIndex = 0;
            }
            // The finish page is saved under the last real page. With no pages at all, savePage
            // becomes -1 and the save is skipped.
            int savePage = pageIndex;
            if (pageIndex == wizard.Pages.Count)
            {
                savePage--;
            }
            if (savePage >= 0 && wizard.ReadOnly == false)
            {
                options = Save(wizard, string.Empty, wizard.InProgressAnswerFileGuid, string.Empty, string.Empty, true);
            }

            // These are applied after Save because Save replaces the options object.
            options.LogRenderPage = logRenderPage;
            options.IsPageNav = true;
            return RenderCurrentPage(wizard, options);
        }

        /// <summary>
        /// Validates only the current instance of the current page. It returns true on the finish
        /// page, so actions from there are never blocked.
        /// </summary>
        private bool ValidatePage(WizardSession wizard, bool isNextAction)
        {
            int currentPageIndex = wizard.CurrentPageIndex;
            if (currentPageIndex < wizard.Pages.Count)
            {
                if (wizard.Pages[currentPageIndex].PageModel.IsRepeated)
                {
                    // The true argument runs the last-row repeat check, which is the "repeat
                    // validation hack" named in LoadWizardSteps.
                    if (wizard.Pages[currentPageIndex].Validate(wizard.CurrentPageRepeatIndex, isNextAction, true) == false)
                    {
                        return false;
                    }
                }
                else
                {
                    if (wizard.Pages[currentPageIndex].Validate(true) == false)
                    {
                        return false;
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Renders the current page.
        /// </summary>
        /// <param name="wizard">The wizard.</param>
        /// <param name="renderOptions">Render page settings.</param>
        /// <returns>Rendered page.</returns>
        protected ActionResult RenderCurrentPage(WizardSession wizard, RenderOptions renderOptions)
        {
            return RenderCurrentPage(CreatePageViewModel(wizard), renderOptions);
        }

        /// <summary>
        /// Renders the page.
        /// </summary>
        /// <param name="wizard">The wizard.</param>
        /// <param name="pageIndex">Index of the page.</param>
        /// <param name="repeatIndex">Index of the repeat.</param>
        /// <param name="gen">if set to <c>true</c> generate project after render.</param>
        /// <param name="logGuid">Log GUID of the run session.</param>
        /// <param name="renderOptions">Render Page options.</param>
        /// <returns>Rendered page</returns>
        protected ActionResult RenderPage(WizardSession wizard, int? pageIndex, int? repeatIndex, bool? gen,
            Guid logGuid, RenderOptions renderOptions)
        {
            // Rendering by index repeats the state check because it can be called directly, for
            // example after a generate failure.
            ActionResult redirectResult = CheckWizardState(wizard);
            if (redirectResult != null)
            {
                return redirectResult;
            }

            if (pageIndex.HasValue)
            {
                // Pages.Count is accepted as the finish page. Any other index is taken only when
                // it exists and its page is visible, and otherwise the current page stays.
                if (pageIndex.Value == wizard.Pages.Count)
                {
                    wizard.CurrentPageIndex = pageIndex.Value;
                }
                else
                {
                    if (pageIndex.Value < wizard.Pages.Count && wizard.Pages[pageIndex.Value].IsVisible == true)
                    {
                        wizard.CurrentPageIndex = pageIndex.Value;
                    }
                }
            }
            else
            {
                // -1 marks a session that has not entered a page yet. It opens on the first
                // visible page, or on the finish page if none is visible.
                if (wizard.CurrentPageIndex == -1)
                {
                    wizard.CurrentPageIndex = wizard.NextPage(-1);
                    wizard.CurrentPageRepeatIndex = 0;
                    if (wizard.CurrentPageIndex == -1)
                    {
                        wizard.CurrentPageIndex = wizard.Pages.Count;
                    }
                }
            }

            // Repeat selection applies only to repeated real pages. Every other page is pinned to
            // row 0.
            if (wizard.CurrentPageIndex < wizard.Pages.Count && wizard.Pages[wizard.CurrentPageIndex].PageModel.IsRepeated)
            {
                if (repeatIndex.HasValue)
                {
                    // NORMAL_PAGE or REPEAT_PAGE_HEADING here means the pane heading was chosen,
                    // which opens the first row.
                    if (repeatIndex.Value == NORMAL_PAGE || repeatIndex.Value == REPEAT_PAGE_HEADING)
                    {
                        // Going to repeat page heading
                        wizard.CurrentPageRepeatIndex = 0;
                    }
                    else
                    {
                        // An out-of-range repeat index leaves the current row unchanged instead of
                        // failing.
                        if (repeatIndex.Value < wizard.Pages[wizard.CurrentPageIndex].Rows.Count)
                        {
                            wizard.CurrentPageRepeatIndex = repeatIndex.Value;
                        }
                    }
                }
                else
                {
                    wizard.CurrentPageRepeatIndex = 0;
                }
            }
            else
            {
                wizard.CurrentPageRepeatIndex = 0;
            }

            // gen=true skips rendering and goes straight to validation and generation.
            if (gen.HasValue && gen.Value)
            {
                return GenerateProjectResult(wizard);
            }
            else
            {
                renderOptions.IsPageNav = true;
                return RenderCurrentPage(wizard, renderOptions);
            }
        }

        /// <summary>
        /// Renders the current page.
        /// </summary>
        /// <param name="model">The model.</param>
        /// <param name="renderOptions">Render page settings.</param>
        /// <returns>Current page partial view</returns>
        protected ActionResult RenderCurrentPage(PageViewModel model, RenderOptions renderOptions)
        {
            WizardSession wizard = model.Wizard;
            int currentPageIndex = model.Wizard.CurrentPageIndex;
            ActionResult result;

            bool useStandardSave;
            // Providers run first so that useStandardSave is known before the save buttons are
            // decided below.
            GetStateExtensionUI(model, wizard, out useStandardSave);

            model.ShowSavedMessage = renderOptions.ShowSavedMessage;
            model.ShowTempUserSavedMessage = renderOptions.ShowTempUserSaveMessage;
            model.ShowTaskCompletedMessage = renderOptions.ShowTaskCompletedMessage;
            model.HasReassigned = renderOptions.HasReassigned;
            // The page scrolls to top only when the options ask for it and model binding produced
            // no errors. This keeps the user near invalid input.
            model.ScrollToTop = renderOptions.ScrollToTop && ModelState.IsValid;
            model.HasSaved = renderOptions.HasSaved;

            // A page index equal to Pages.Count is the finish page, which has no Page object.
            if (currentPageIndex == wizard.Pages.Count)
            {
                // Finish page
                if (wizard.WizardModel.FinishPageVisible || (wizard.Workflow.WorkflowModel.HasWorkflow && !wizard.Workflow.IsNextStateFinish()))
                {
                    // If the workflow can move to its next state with no user input, generation
                    // starts without showing the finish page.
                    if (wizard.Workflow.WorkflowModel.HasWorkflow && model.WorkflowViewModel != null
                        && wizard.CanAutoTransitionToNextState(model.WorkflowViewModel.NextStateTransition))
                    {
                        // No need to model validate if the next page is the FINISH page
                        return GenerateProjectResult(wizard);
                    }
                    else
                    {
                        // Keep validation flag during page refresh
                        model.HasValidationChanged = true;
                        
                        model.PageListJson = JsonConvert.SerializeObject(LoadWizardSteps(wizard, true));
                        model.ShowProviderSave = false;

                        // Validation messages are cleared without raising change events. This
                        // follows the validation the pane build above just ran.
                        wizard.ClearValidationMessageNoEvent();

                        if (wizard.Workflow.WorkflowModel.HasWorkflow && !wizard.Workflow.IsNextStateFinish())
                        {
                            StateTransition nextStateTransition = model.WorkflowViewModel.NextStateTransition;
                            if (nextStateTransition != null)
                            {
                                SetSendToDisplayInformation(model, nextStateTransition);
                            }
                        }
                        else
                        {
                            // The save prompt on the finish page is also hidden for in-page lookup
                            // display and for guests, which the normal-page rule below does not
                            // check.
                            model.AnswerFilePromptViewModel.ShowSave = wizard.WizardDisplay != WizardDisplayMode.External &&
                                                 wizard.WizardDisplay != WizardDisplayMode.InPageLookup &&
                                                 !model.IsGuest &&
                                                 !wizard.ReadOnly && wizard.WizardModel.AllowSave;
                        }

                        LogInteractionPageFocus(renderOptions.LogRenderPage, wizard, model.PageName);
                        result = PartialView("Page", model);
                    }
                }
                else
                {
                    result = GenerateProjectResult(wizard);
                }
            }
            else
            {
                model.ShowSave = wizard.WizardDisplay != WizardDisplayMode.External &&
                                 !wizard.ReadOnly && wizard.WizardModel.AllowSave;

                // Without a workflow, a state provider that turns off the standard save replaces
                // it with its own save button.
                if (model.ShowSave && !useStandardSave && !wizard.Workflow.WorkflowModel.HasWorkflow)
                {
                    model.ShowSave = false;
                    model.ShowProviderSave = true;
                }

                // A guest keeps the save button only when the temporary-user save is available.
                // See ShowGuestSave.
                if (model.ShowSave && model.IsGuest && !ShowGuestSave(wizard))
                {
                    model.ShowSave = false;
                }

                // Only navigations re-run validation while the pane is built. Row edits and plain
                // refreshes just show the existing state.
                if (renderOptions.IsPageNav)
                {
                    // Keep validation flag during page load
                    model.HasValidationChanged = true;
                    model.PageListJson = JsonConvert.SerializeObject(LoadWizardSteps(wizard, true));
                }
                else
                {
                    model.PageListJson = JsonConvert.SerializeObject(LoadWizardSteps(wizard, false));
                }

                LogInteractionPageFocus(renderOptions.LogRenderPage, wizard, wizard.Pages[wizard.CurrentPageIndex].PageModel.Name);
                result = PartialView("Page", model);
            }

            // The message is cleared after it is copied into the view, so a validation message
            // appears on one render only.
            wizard.LastValidationMessage = "";

            return result;
        }

        /// <summary>
        /// Guest save needs the feature enabled on the wizard and the guest access module licensed
        /// for the business unit. It also needs either a workflow task-list state or an EmailTo
        /// expression that evaluates to a non-empty address.
        /// </summary>
        private bool ShowGuestSave(WizardSession wizard)
        {
            bool showGuestAccess = wizard.WizardModel.TemporaryUserSaveSettings.IsEnabled()
                && ServiceLocator.Current.GetInstance<IDataService>().HasModule(wizard.BusinessUnitGuid, CybevexModule.TemporaryUserSave);

            if (showGuestAccess)
            {
                // With a workflow task-list state, the guest save does not depend on an email
                // address.
                if (wizard.WizardModel.Workflow.HasWorkflow && wizard.Workflow.TaskListStateGuid != Guid.Empty)
                {
                    showGuestAccess = true;
                }
                else
                {
                    string emailTo = AnswerExpressionBuilder.EvaluateValidReferences(wizard.WizardModel.TemporaryUserSaveSettings.EmailTo, wizard, null, string.Empty, false);
                    if (string.IsNullOrEmpty(emailTo))
                    {
                        showGuestAccess = false;
                    }
                }
            }

            return showGuestAccess;
        }

        /// <summary>
        /// Return list of wizard steps up to current question / row.
        /// </summary>
        /// <param name="wizard">Wizard session.</param>
        /// <param name="runValidation">Evaluate validation rules.</param>
        /// <returns>List of steps (navigation pane contents)</returns>
        protected List<PageListItem> LoadWizardSteps(WizardSession wizard, bool runValidation)
        {
            List<PageListItem> wizardPages = new List<PageListItem>();

            // A hidden navigation pane produces an empty list. The page view model still
            // serialises it.
            if (!wizard.WizardModel.HideNavigationPane)
            {
                // The index starts at -1 and is incremented first in the loop, so it matches each
                // page's position, including hidden pages that are skipped.
                int pageIndex = -1;
                int currentPage = wizard.CurrentPageIndex;
                int currentRepeatIndex = wizard.CurrentPageRepeatIndex;
                int maxVisitedPage = wizard.MaximumVisitedPageIndex;

                foreach (Page page in wizard.Pages)
                {
                    pageIndex++;

                    if (page.IsVisible)
                    {
                        bool isPageValid = false;
                        bool isPageSortable = false;

                        // Pages at or after the furthest visited page are shown as valid without
                        // checking, so the user is not warned about pages they have not reached.
                        if (!runValidation || pageIndex >= maxVisitedPage)
                        {
                            // Don't bother checking validation of pages that come after the furthest validated page.
                            isPageValid = true;
                        }
                        else if (pageIndex >= currentPage)
                        {
                            // Only need to evaluate the validation of the top-level page if it goes further than the current page.
                            if (page.HasValidated)
                            {
                                isPageValid = page.Validate(false);
                                page.ClearValidation();
                            }
                        }
                        else
                        {
                            // Earlier pages are marked as validated and report their stored
                            // IsValid, with no new validation run.
                            page.HasValidated = true;
                            isPageValid = page.IsValid;
                        }

                        // Drag sorting is offered only for repeated pages that are unlocked and
                        // allow sorting. Each row entry uses the same value as its heading.
                        isPageSortable = page.PageModel.IsRepeated && page.IsRepeatUnlocked && page.PageModel.AllowSorting;

                        wizardPages.Add(new PageListItem
                        {
                            Name = WebUtility.HtmlEncode(page.NameFormatted),
                            Index = pageIndex.ToString(CultureInfo.InvariantCulture),
                            IsValid = isPageValid,
                            IsCurrentPage = pageIndex == currentPage,
                            RepeatIndex = (page.PageModel.IsRepeated ? REPEAT_PAGE_HEADING : NORMAL_PAGE),
                            IsVisited = pageIndex <= maxVisitedPage,
                            IsSortable = isPageSortable
                        });

                        if (page.PageModel.IsRepeated)
                        {
                            for (int rowIndex = 0; rowIndex < page.Rows.Count; rowIndex++)
                            {
                                // Row checks use '>' where the page-level check uses '>=', so rows
                                // of the furthest visited page are still validated.
                                if (!runValidation || pageIndex > maxVisitedPage)
                                {
                                    // Don't bother checking validation of pages that come after the furthest validated page.
                                    isPageValid = true;
                                }
                                else if (pageIndex == currentPage && rowIndex >= currentRepeatIndex)
                                {
                                    // Don't bother checking validation of rows that come after the current page.
                                    isPageValid = true;
                                }
                                else if (rowIndex != page.Rows.Count - 1)
                                {
                                    // Not the 'next' row, so skip repeat validation hack
                                    isPageValid = page.Validate(rowIndex, false, false);
                                }
                                else
                                {
                                    // Need to attempt repeat validation hack.
                                    isPageValid = page.Validate(rowIndex, false, true);
                                    // Only the last row runs the repeat check. If it passes, the
                                    // minimum and maximum repeat counts are also enforced, so a
                                    // page short of its minimum shows its last row as invalid.
                                    if (isPageValid)
                                    {
                                        // Apply min repat limit
                                        isPageValid = page.IsMinMaxRepeatValid();
                                    }
                                }
                                wizardPages.Add(new PageListItem
                                {
                                    Name = WebUtility.HtmlEncode("(" + (rowIndex + 1) + ") " + ((PageRepeatRow)page.Rows[rowIndex]).RepeatTitleFormatted),
                                    Index = pageIndex.ToString(CultureInfo.InvariantCulture),
                                    IsValid = isPageValid,
                                    IsCurrentPage = pageIndex == currentPage && rowIndex == currentRepeatIndex,
                                    RepeatIndex = rowIndex,
                                    IsSortable = isPageSortable
                                });
                            }
                        }
                    }
                }

                // Add Finish Page
                if (!wizard.ReadOnly && (((
                    !wizard.Workflow.WorkflowModel.HasWorkflow ||
                    (wizard.Workflow.WorkflowModel.HasWorkflow && wizard.Workflow.IsNextStateFinish() &&
                     wizard.Workflow.CurrentState.WorkflowStateModel.ParallelSectionGuid == Guid.Empty)) &&
                    (wizard.WizardModel.FinishPageVisible && wizard.FinishPageConditions.CheckCondition(false))) ||
                    (wizard.Workflow.WorkflowModel.HasWorkflow && wizard.Workflow.HasVisibleTransitionPage())))
                {
                    string pageName = null;

                    // For a workflow that is not finishing, the entry is named after the title of
                    // the chosen transition. If no state is selected, a single available next
                    // state is used.
                    if (wizard.Workflow.WorkflowModel.HasWorkflow && !wizard.Workflow.IsNextStateFinish())
                    {
                        //Try to get next page name from transition
                        StateTransition nextStateTransition = null;
                        if (wizard.Workflow.NextSelectedState != null && wizard.Workflow.AvailableNextStates.Contains(wizard.Workflow.NextSelectedState))
                        {
                            nextStateTransition = wizard.Workflow.CurrentState.Transitions.Find(s => s.StateId == wizard.Workflow.NextSelectedState.Id);
                        }
                        else if (wizard.Workflow.AvailableNextStates.Count == 1)
                        {
                            nextStateTransition = wizard.Workflow.CurrentState.Transitions.Find(s => s.StateId == wizard.Workflow.AvailableNextStates[0].Id);
                        }

                        if (nextStateTransition != null)
                        {
                            pageName = WebUtility.HtmlEncode(AnswerExpressionBuilder.EvaluateValidReferences(nextStateTransition.StateTransitionModel.PageTitle, wizard, null, Strings.Finish, false));
                        }
                    }

                    // This falls back to the wizard's finish title, and then to the localised
                    // "Finish" text.
                    if (pageName == null)
                    {
                        pageName = WebUtility.HtmlEncode(AnswerExpressionBuilder.EvaluateValidReferences(wizard.WizardModel.FinishTitle, wizard, null, Strings.Finish, false));
                    }

                    wizardPages.Add(new PageListItem
                    {
                        Name = pageName,
                        Index = wizard.Pages.Count.ToString(CultureInfo.InvariantCulture),
                        IsValid = true, // Never validates the Finish page
                        IsCurrentPage = pageIndex + 1 == currentPage,
                        RepeatIndex = NORMAL_PAGE
                    });
                }
            }

            return wizardPages;
        }

        /// <summary>
        /// Gets the comments popup (iframe) window.
        /// </summary>
        /// <param name="wizard">The wizard user state.</param>
        /// <param name="id">The question id.</param>
        /// <param name="fragmentGuid">The guid of the fragment.</param>
        /// <param name="repeatPath">Path from root to the the editable table containging question.</param>
        /// <returns>View model for comments.</returns>
        [HttpGet]
        [DuplicateLoginCheck]
        [AdHocLoginCheck]
        public ActionResult CommentsPopupWindow([ModelBinder(typeof(SessionBinder))] WizardSession wizard, Guid id, Guid fragmentGuid, string repeatPath)
        {
            // With no session found, for example after expiry, the popup returns a script that
            // closes the dialog in the parent page instead of an error view.
            if (wizard == null)
            {
                return Content("<script type=\"text/javascript\">parent.wiz.closeLargeDraggableModal();</script>");
            }

            // Questions are searched across all rows of the current page, unlike sections, which
            // are searched within the current row only.
            Question question = (Question)wizard.Pages[wizard.CurrentPageIndex].FindQuestionDeep(fragmentGuid, id, null);
            if (question.LayoutRepeatParent != null)
            {
                question = (Question)question.WizardFragment.GetRepeatPathNode(question, repeatPath.Split(','));
            }

            CommentsPopupWindowViewModel viewModelComments = new CommentsPopupWindowViewModel(question);
            viewModelComments.QueryString = Request.Url.Query;
            return View(viewModelComments);
        }

        /// <summary>
        /// Updates the displayed comments based on user action.
        /// </summary>
        /// <param name="wizard">The wizard user state.</param>
        /// <param name="id">The question id.</param>
        /// <param name="fragmentGuid">The guid of the fragment.</param>
        /// <param name="repeatPath">Path from root to the the editable table containging question.</param>
        /// <param name="command">Button clicked to update view.</param>
        /// <param name="addComment">New comment to add.</param>
        /// <param name="selectedCommentId">Id of comment to edit or delete.</param>
        /// <returns>View model for comments.</returns>
        [HttpPostOrRedirect]
        [ActionName("commentsPopupWindow")]
        [DuplicateLoginCheck]
        [AdHocLoginCheck]
        public ActionResult CommentsPopupWindowUpdate([ModelBinder(typeof(SessionBinder))] WizardSession wizard, Guid id, Guid fragmentGuid, string repeatPath, string command, string addComment, string selectedCommentId)
        {

            // Same guard as the GET version. Both share the action name commentsPopupWindow and
            // are told apart by HTTP method.
            if (wizard == null)
            {
                return Content("<script type=\"text/javascript\">parent.wiz.closeLargeDraggableModal();</script>");
            }

            Question question = wizard.Pages[wizard.CurrentPageIndex].FindQuestionDeep(fragmentGuid, id, null);
            if (question.LayoutRepeatParent != null)
            {
                question = (Question)question.WizardFragment.GetRepeatPathNode(question, repeatPath.Split(','));
            }

            // command is the name of the button clicked in the popup. Any other value just
            // re-renders the comments.
            if (command == "AddComment")
            {
                // Blank or whitespace-only comments are ignored.
                if (string.IsNullOrWhiteSpace(addComment) == false)
                {
                    // Add the new comment
                    Comment newComment = new Comment();
                    newComment.TimeStamp = DateTime.UtcNow;
                    newComment.UserId = wizard.UserGuid;
                    newComment.Id = Guid.NewGuid();
                    AddressBookItem user = ServiceLocator.Current.GetInstance<IDataService>().GetUserAddress(wizard.UserGuid);
                    // The display name uses the full name first, then first and last name, then
                    // the account user name.
                    if (!string.IsNullOrWhiteSpace(user.FullName))
                    {
                        newComment.CommenterName = user.FullName;
                    }
                    else if (!string.IsNullOrWhiteSpace(user.FirstName) || !string.IsNullOrWhiteSpace(user.LastName))
                    {
                        newComment.CommenterName = user.FirstName + " " + user.LastName;
                    }
                    else
                    {
                        newComment.CommenterName = ServiceLocator.Current.GetInstance<IDataService>().GetUserName(wizard.UserGuid);
                    }
                    // When purging is enabled, new comments start flagged to keep, and the flag
                    // date is set. Otherwise the date is DateTime.MinValue.
                    newComment.Keep = wizard.EnableCommentsPurge;
                    newComment.KeepFlagDate = wizard.EnableCommentsPurge ? DateTime.UtcNow : DateTime.MinValue;
                    newComment.Deleted = false;
                    newComment.CommentText = addComment;
                    // HasComments being false is treated as having no list, so a new list is
                    // created before adding.
                    if (question.HasComments)
                    {
                        question.Comments.Add(newComment);
                    }
                    else
                    {
                        question.Comments = new List<Comment>();
                        question.Comments.Add(newComment);
                    }
                }
            }
            else if (command == "SaveUpdate")
            {
                if (question.HasComments)
                {
                    // Get the comment to save
                    string commentId = selectedCommentId.Replace("_", "-");
                    // Only the current user's own comment can be edited. A blank edit leaves the
                    // text and timestamp unchanged.
                    foreach (Comment c in question.Comments.Where(ct => new Guid(commentId) == ct.Id && ct.UserId == wizard.UserGuid))
                    {
                        string newValue = Request.Form["txtEditComment_" + commentId.Replace("-", "_")].ToString().Trim();
                        if (!string.IsNullOrEmpty(newValue))
                        {
                            c.CommentText = newValue;
                            c.TimeStamp = DateTime.UtcNow;
                        }
                    }
                }
            }
            else if (command == "DoDelete")
            {
                // Delete the comment
                if (question.HasComments)
                {
                    string commentId = selectedCommentId.Replace("_", "-");
                    // Deletion is limited to the current user's comment. It only sets the Deleted
                    // flag, so the comment stays in the list.
                    Comment deleteComment = question.Comments.Where(c => c.Id == new Guid(commentId) && c.UserId == wizard.UserGuid).FirstOrDefault();
                    if (deleteComment != null)
                    {
                        deleteComment.Deleted = true;
                    }
                }
            }

            CommentsPopupWindowViewModel viewModelComments = new CommentsPopupWindowViewModel(question);
            viewModelComments.QueryString = Request.Url.Query;
            return View(viewModelComments);
        }

        /// <summary>
        /// Toggles whether a comment is preserved via a new answerfile.
        /// </summary>
        /// <param name="wizard">The wizard user state.</param>
        /// <param name="id">The question id.</param>
        /// <param name="fragmentGuid">The guid of the fragment.</param>
        /// <param name="repeatPath">Path from root to the the editable table containging question.</param>
        /// <param name="commentId">Id of comment to edit or delete.</param>
        /// <returns>Always returns true to client</returns>
        [HttpGet]
        [DuplicateLoginCheck]
        [AdHocLoginCheck]
        public ActionResult CommentKeep([ModelBinder(typeof(SessionBinder))] WizardSession wizard, Guid id, Guid fragmentGuid, string repeatPath, string commentId)
        {
            Question question = wizard.Pages[wizard.CurrentPageIndex].FindQuestionDeep(fragmentGuid, id, null);
            if (question.LayoutRepeatParent != null)
            {
                question = (Question)question.WizardFragment.GetRepeatPathNode(question, repeatPath.Split(','));
            }

            // Get the comment to toggle
            if (question.HasComments)
            {
                // Every comment with the matching id has its keep flag flipped and its flag date
                // set to now. The response is "True" in every case.
                foreach (Comment c in question.Comments.Where(c1 => new Guid(commentId.Replace("_", "-")) == c1.Id))
                {
                    c.Keep = !c.Keep;
                    c.KeepFlagDate = DateTime.UtcNow;
                }
            }

            return Content("True");
        }

        /// <summary>
        /// Marks all comments for question as read.
        /// </summary>
        /// <param name="wizard">The wizard user state.</param>
        /// <param name="id">The question id.</param>
        /// <param name="fragmentGuid">The guid of the fragment.</param>
        /// <param name="repeatPath">Path from root to the the editable table containging question.</param>
        /// <param name="userGuid">Id of the user to mark comments read for.</param>
        /// <returns>Always returns true to client.</returns>
        [HttpGet]
        [DuplicateLoginCheck]
        [AdHocLoginCheck]
        public ActionResult CommentViewUpdate([ModelBinder(typeof(SessionBinder))] WizardSession wizard, Guid id, Guid fragmentGuid, string repeatPath, Guid userGuid)
        {
            Question question = wizard.Pages[wizard.CurrentPageIndex].FindQuestionDeep(fragmentGuid, id, null);
            if (question.LayoutRepeatParent != null)
            {
                question = (Question)question.WizardFragment.GetRepeatPathNode(question, repeatPath.Split(','));
            }
            // Marks the comments as viewed for the userGuid passed in the query, not for the
            // session user.
            question.SetCommentsLastViewed(userGuid);

            return Content("True");
        }

        /// <summary>
        /// Handles selecting and displaying and active tab.
        /// </summary>
        /// <param name="wizard">The wizard user state.</param>
        /// <param name="custAction">formated string containing tab details.</param>
        /// <returns>A partial view.</returns>
        [HttpPostOrRedirect]
        [DuplicateLoginCheck]
        [AdHocLoginCheck]
        public ActionResult SelectTab([ModelBinder(typeof(WizardBinder))] WizardSession wizard, string custAction)
        {
            ActionResult redirectResult = CheckWizardState(wizard);
            if (redirectResult != null)
            {
                return redirectResult;
            }

            // custAction has the form "objectGuid_repeatPath_activeIndex_fragmentGuid". The repeat
            // path must use commas, not underscores, or the fields shift.
            string[] array = custAction.Split('_');

            Guid objId = new Guid(array[0]);
            string path = array[1];
            string activeIndex = array[2];
            Guid fragId = new Guid(array[3]);

            TabGroup tab = (TabGroup)wizard.Pages[wizard.CurrentPageIndex].Rows[wizard.CurrentPageRepeatIndex].FindChildObjectDeep(fragId, objId);
            if (tab.LayoutRepeatParent != null)
            {
                tab = (TabGroup)tab.WizardFragment.GetRepeatPathNode(tab, path.Split(','));
            }

            // The active tab changes only for a numeric index that differs from the current one.
            // Anything else renders the page unchanged.
            if (Functions.IsNumeric(activeIndex) && tab.ActivePage != Convert.ToInt32(activeIndex))
            {
                tab.ActivePage = Convert.ToInt32(activeIndex);
            }

            return RenderCurrentPage(wizard, new RenderOptions() { IsPageNav = true, ScrollToTop = false });
        }

        /// <summary>
        /// The window displayed placing the iframe that contains the ink question zoomed in.
        /// </summary>
        /// <param name="wizard">The wizard user state.</param>
        /// <param name="id">The question id.</param>
        /// <param name="fragmentGuid">The guid of the fragment.</param>
        /// <param name="repeatPath">Path from root to the the editable table containging question.</param>
        /// <returns>A partial view containing the ink question control window.</returns>
        [HttpGet]
        [DuplicateLoginCheck]
        [AdHocLoginCheck]
        public ActionResult ZoomedInInkWindow([ModelBinder(typeof(SessionBinder))] WizardSession wizard, Guid id, Guid fragmentGuid, string repeatPath)
        {
            if (wizard == null)
            {
                return Content("<script type=\"text/javascript\">parent.wiz.closeFullscreenModal();</script>");
            }

            // The cast assumes the id refers to an ink question. The zoomed view reuses the normal
            // ink view model with ZoomedIn set.
            InkQuestion question = (InkQuestion)wizard.Pages[wizard.CurrentPageIndex].FindQuestionDeep(fragmentGuid, id, null);
            if (question.LayoutRepeatParent != null)
            {
                question = (InkQuestion)question.WizardFragment.GetRepeatPathNode(question, repeatPath.Split(','));
            }
            InkQuestionViewModel model = ServiceLocator.Current.GetInstance<IViewModelFactory>().Create<InkQuestionViewModel>(question);
            model.ZoomedIn = true;

            return View(model);
        }

        /// <summary>
        /// HTML markup for the lookup question results dialog iframe.
        /// </summary>
        /// <param name="wizard">The wizard user state.</param>
        /// <param name="id">The question id.</param>
        /// <param name="fragmentGuid">The guid of the fragment.</param>
        /// <param name="repeatPath">Path from root to the the editable table containging question.</param>
        /// <param name="selectedIndex">Indicates which item is selected in the table.</param>
        /// <param name="keyFieldValues">keyfield values is a list of old keyfield values by id and value.</param>
        /// <returns>An ActionResult</returns>
        [HttpGet]
        [DuplicateLoginCheck]
        [AdHocLoginCheck]
        public ActionResult DataPopupWindow([ModelBinder(typeof(SessionBinder))] WizardSession wizard, Guid id, Guid fragmentGuid, string repeatPath, string selectedIndex, string keyFieldValues)
        {
            if (wizard == null)
            {
                return Content("<script type=\"text/javascript\">parent.wiz.closeLargeModal();</script>");
            }

            DatasourceQuestion question = (DatasourceQuestion)wizard.Pages[wizard.CurrentPageIndex].FindQuestionDeep(fragmentGuid, id, null);
            if (question.LayoutRepeatParent != null)
            {
                question = (DatasourceQuestion)question.WizardFragment.GetRepeatPathNode(question, repeatPath.Split(','));
            }

            DataFieldQuestionViewModel model = ServiceLocator.Current.GetInstance<IViewModelFactory>().Create<DataFieldQuestionViewModel>(question);
            model.CurrentSelectedIndex = selectedIndex;
            // keyFieldValues carries the key-field filters the user entered before. Its format is
            // the one that DataPopupWindowUpdate writes.
            model.CurrentUserFilters = GetEnteredUserFilters(keyFieldValues);
            // CurrentSelectedIndex and SelectedIndex both start from the posted selection.
            model.SelectedIndex = selectedIndex;
            model.ShowQuestionTemplate = false;
            model.QueryString = Request.Url.Query;

            return View(model);
        }

        /// <summary>
        /// Update window displaying the lookup question results when the user selects a new value.
        /// </summary>
        /// <param name="wizard">The wizard user state.</param>
        /// <param name="id">The question id.</param>
        /// <param name="fragmentGuid">The guid of the fragment.</param>
        /// <param name="repeatPath">Path from root to the the editable table containging question.</param>
        /// <returns>javascript for updating the live refresh control.</returns>
        [HttpPostOrRedirect]
        [ActionName("DataPopupWindow")]
        [DuplicateLoginCheck]
        [AdHocLoginCheck]
        public ActionResult DataPopupWindowUpdate([ModelBinder(typeof(SessionBinder))] WizardSession wizard, Guid fragmentGuid, Guid id, string repeatPath)
        {
            string strChangeScript = "";

            if (wizard == null)
            {
                return Content("<script type=\"text/javascript\">parent.wiz.closeLargeModal();</script>");
            }

            DatasourceQuestion question = (DatasourceQuestion)wizard.Pages[wizard.CurrentPageIndex].FindQuestionDeep(fragmentGuid, id, null);
            if (question.LayoutRepeatParent != null)
            {
                question = (DatasourceQuestion)question.WizardFragment.GetRepeatPathNode(question, repeatPath.Split(','));
            }

            Cybevex.QAWizard.Design.DatasourceQuestion sqModel = (Cybevex.QAWizard.Design.DatasourceQuestion)question.QuestionModel;

            string questionName = IdHelper.IdFor(question);

            string selectedIndex = Request.Form[questionName + "_hidSelectedIndex"];

            // try and set it on the live refresh control
            strChangeScript +=
                "parent.document.getElementById('" +
                HttpUtility.JavaScriptStringEncode(Request.QueryString["KeyFieldControl"]) +
                "').value = ";

            List<KeyField> key = ServiceLocator.Current.GetInstance<IDataService>().GetRequiredKeyFields(((Cybevex.QAWizard.Design.DatasourceQuestion)question.QuestionModel).DataObjectGuid);

            // Without key field data for the data object, the dialog just closes and nothing is
            // written back.
            if (key == null)
            {
                return Content("<script type=\"text/javascript\">parent.wiz.closeLargeModal();</script>");
            }

            string value = null;
            string keyFieldValues = "";
            // Key fields are packed as "id*value" pairs joined by '|', for example
            // "3*Smith|7*2020". This is the format GetEnteredUserFilters reads back.
            foreach (KeyField keyField in key)
            {
                value = Request.Form[questionName + "_KeyField_" + keyField.KeyFieldId].ToString();
                keyFieldValues += keyField.KeyFieldId + "*" + value + "|";
            }

            keyFieldValues = keyFieldValues.TrimEnd('|');

            strChangeScript +=
                "'" + HttpUtility.JavaScriptStringEncode(keyFieldValues) + "';";

            strChangeScript +=
                "parent.document.getElementById('" +
                HttpUtility.JavaScriptStringEncode(Request.QueryString["Data"]) +
                "').value = '" + HttpUtility.JavaScriptStringEncode(selectedIndex) + "';";

            string displayValue = null;
            // For single select, "-1" or an empty index means nothing was selected. In
            // multi-select, "None" means nothing and an empty value means every row.
            if (question.QuestionModel.SelectionType == SelectionType.Single)
            {
                // Non-short-circuit '|' is used here. Both sides are evaluated, and the result is
                // the same as with '||'.
                if (selectedIndex == "-1" | string.IsNullOrEmpty(selectedIndex))
                {
                    displayValue = Strings.NoneSelected;
                }
                else
                {
                    // The display field is used unless it is empty, or it is "[Answer]" with no
                    // answer display field. In those cases the text falls back to "1 selected".
                    if (!string.IsNullOrEmpty(sqModel.DisplayField) &&
                        (
                            (sqModel.DisplayField.Equals("[Answer]", StringComparison.OrdinalIgnoreCase)
                            && string.IsNullOrEmpty(sqModel.AnswerDisplayField)) == false))
                    {
                        try
                        {
                            object value2 = question.OutputValue(Convert.ToInt32(selectedIndex),
                                sqModel.DisplayField, false);

                            if (value2 != null)
                            {
                                displayValue = value2.ToString();
                            }
                            else
                            {
                                displayValue = Strings.NoneSelected;
                            }
                        }
                        catch
                        {
                            displayValue = string.Format(Strings.NumberSelected, "1");
                        }
                    }
                    else
                    {
                        displayValue = string.Format(Strings.NumberSelected, "1");
                    }
                }
            }
            else
            {
                if (selectedIndex == "None")
                {
                    displayValue = Strings.NoneSelected;
                }
                else if (string.IsNullOrEmpty(selectedIndex))
                {
                    displayValue = string.Format(Strings.NumberSelected, question.DataSource.RowCount(false));
                }
                else
                {
                    // The count is the number of comma-separated indexes. For example, "0,4,9"
                    // gives 3.
                    displayValue = string.Format(Strings.NumberSelected, selectedIndex.Split(',').Length);
                }
            }

            strChangeScript +=
                "parent.document.getElementById('" +
                HttpUtility.JavaScriptStringEncode(Request.QueryString["TextBox"]) +
                "').value = '" + HttpUtility.JavaScriptStringEncode(displayValue) + "';";

            // A mandatory question is marked as passing in the parent right away, since a
            // selection has just been made.
            if (question.IsMandatory)
            {
                strChangeScript += "parent.validate.setPass('#" + questionName + "');";
            }

            string strUpdateDependantQuestions = "";
            // When other questions depend on this one, the parent page is reloaded after the
            // dialog closes.
            if (question.IsRealtimeParentQuestion)
            {
                strUpdateDependantQuestions += "parent.wiz.reload();";
            }

            return Content("<script type=\"text/javascript\">" + strChangeScript + "parent.wiz.closeLargeModal();" + strUpdateDependantQuestions + "</script>");
        }

        /// <summary>
        /// Save the answer file.
        /// </summary>
        /// <param name="wizard">The wizard user state.</param>
        /// <param name="hidSaveDescription">answer file description.</param>
        /// <param name="hidSavedInProgress">answer file guid.</param>
        /// <param name="autoSave">If this is not explicitly specified as a save action from wizard</param>
        /// <returns>can be a modal render (partial view) or a redirect on success.</returns>
        [HttpPostOrRedirect]
        [DuplicateLoginCheck]
        [AdHocLoginCheck]
        public ActionResult SaveAnswerFile([ModelBinder(typeof(WizardBinder))] WizardSession wizard, string hidSaveDescription, Guid? hidSavedInProgress, bool? autoSave)
        {
            ActionResult redirectResult = CheckWizardState(wizard, true);
            if (redirectResult != null)
            {
                return redirectResult;
            }

            // A save that is not marked as automatic is treated as an explicit user save.
            RenderOptions renderOptions = Save(wizard, hidSaveDescription, hidSavedInProgress, string.Empty, string.Empty, autoSave ?? false);
            renderOptions.ScrollToTop = false;
            return RenderCurrentPage(wizard, renderOptions);
        }

        /// <summary>
        /// User has opted to generate the project instead of
        /// selecting a page link.
        /// </summary>
        /// <param name="wizard">The wizard user state.</param>
        /// <returns>a kendo window partial view.</returns>
        [HttpPostOrRedirect]
        [DuplicateLoginCheck]
        [AdHocLoginCheck]
        public ActionResult GenerateProject([ModelBinder(typeof(ValidatingWizardBinder))] WizardSession wizard)
        {
            // ValidatingWizardBinder is used here instead of WizardBinder.
            ActionResult redirectResult = CheckWizardState(wizard, true);
            if (redirectResult != null)
            {
                return redirectResult;
            }

            return GenerateProjectResult(wizard);
        }

        /// <summary>
        /// Run validation rules and generate a document (output) if all pages valid.
        /// </summary>
        /// <param name="wizard">The wizard session.</param>
        /// <returns>Rendered output.</returns>
        protected virtual ActionResult GenerateProjectResult(WizardSession wizard)
        {
            // Old messages are cleared first so that only this run's first failure is reported.
            wizard.ClearValidationMessages();

            // With enforced validation, every row of every page is checked, including hidden
            // pages. The first invalid one stops generation and is named in the message. Its
            // "[ErrorPage]" placeholder is replaced with "Page - Row title".
            if (wizard.WizardModel.EnforceValidation)
            {
                foreach (Page page in wizard.Pages)
                {
                    if (page.PageModel.IsRepeated)
                    {
                        for (int i = 0; i < page.Rows.Count; i++)
                        {
                            if (!page.Validate(i, true, true))
                            {
                                //Build invalid message
                                wizard.LastValidationMessage = wizard.WizardModel.InvalidProjectText.Replace("[ErrorPage]", page.NameFormatted + " - " + ((PageRepeatRow)page.Rows[i]).RepeatTitleFormatted);
                                // Passing null page and repeat indexes keeps the current page.
                                return RenderPage(wizard, null, null, false, wizard.ProjectLog, new RenderOptions());
                            }
                        }
                    }
                    else if (!page.Validate(true))
                    {
                        //Build invalid message
                        wizard.LastValidationMessage = wizard.WizardModel.InvalidProjectText.Replace("[ErrorPage]", page.NameFormatted);
                        return RenderPage(wizard, null, null, false, wizard.ProjectLog, new RenderOptions());
                    }
                }
            }

            if (wizard.Workflow.WorkflowModel.HasWorkflow)
            {
                bool isAutoSet;
                // The next workflow state may be picked automatically. The choice is undone below
                // if the workflow is not valid.
                wizard.Workflow.AutoSelectNextState(wizard, out isAutoSet);

                if (!wizard.Workflow.IsValid(wizard))
                {
                    if (string.IsNullOrEmpty(wizard.Workflow.LastValidationMessage))
                    {
                        wizard.LastValidationMessage = wizard.WizardModel.InvalidProjectText.Replace("[ErrorPage]", Strings.Finish);
                    }
                    else
                    {
                        wizard.LastValidationMessage = wizard.Workflow.LastValidationMessage;
                    }

                    // On workflow failure, the chosen state is cleared. A comment is cleared only
                    // when the state was set automatically, so a comment the user typed is kept.
                    wizard.Workflow.NextSelectedState = null;
                    if (isAutoSet)
                    {
                        wizard.Workflow.Comment = null;
                    }

                    return RenderPage(wizard, null, null, false, wizard.ProjectLog, new RenderOptions());
                }
            }

            var names = wizard.DocumentUserEnteredNames;
            if (names != null)
            {
                // Every document needs a name entered by the user. Any empty name returns to the
                // current page instead of generating.
                foreach (var key in names.Keys)
                {
                    if (string.IsNullOrEmpty(names[key]))
                    {
                        return RenderCurrentPage(wizard, new RenderOptions() { IsPageNav = true, ScrollToTop = false });
                    }
                }
            }

            // Generation runs on the client through wiz.generate. It uses a fresh job GUID per
            // request, along with the project group and the run log.
            return Content("<script type=\"text/javascript\">wiz.generate('" + Url.Content("~/GenerateProgress?JobGuid=" + Guid.NewGuid() + "&groupID=" + wizard.ProjectGroupGuid + "&logGuid=" + wizard.ProjectLog) + "');</script>");
        }

        /// <summary>
        /// Parses "id*value|id*value" into filters. Entries with no '*' are skipped. Only the first
        /// '*' splits, so "5*a*b" gives Id 5 with Value "a*b". A non-numeric id throws.
        /// </summary>
        private List<UserFilter> GetEnteredUserFilters(string keyFieldValues)
        {
            List<UserFilter> currentUserFilters = new List<UserFilter>();
            if (!string.IsNullOrEmpty(keyFieldValues))
            {
                var filters = keyFieldValues.Split('|');
                foreach (string filter in filters)
                {
                    // 'filter' looks like: [KeyFieldId] + "*" + [Value].
                    if (filter.Contains("*"))
                    {
                        UserFilter item = new UserFilter();
                        item.Id = Convert.ToInt32(filter.Substring(0, filter.IndexOf('*')));
                        item.Value = filter.Substring(filter.IndexOf('*') + 1);

                        currentUserFilters.Add(item);
                    }
                }
            }

            return currentUserFilters;
        }

        /// <summary>
        /// Post-process the action result.
        /// Propagate the result up to the Run Action button, then the group.
        /// Set any document properties.
        /// </summary>
        /// <param name="wizard">Wizard session.</param>
        /// <param name="runActionButtonResult">Extension result.</param>
        /// <param name="objectId">ObejctId of the run action button.</param>
        /// <param name="repeatPath">URL encoded path of repeats navigating up the wizard structure.</param>
        protected void ProcessActionResult(WizardSession wizard, RunActionButtonResult runActionButtonResult, Guid objectId, string repeatPath)
        {
            // Store results on the button.
            var runActionButton = (RunActionButtonQuestion)wizard.FindQuestion(objectId, null);
            // Like the other handlers, a button inside a repeated layout is resolved to the
            // instance named by the comma-separated repeat path.
            if (runActionButton.LayoutRepeatParent != null)
            {
                runActionButton = (RunActionButtonQuestion)runActionButton.WizardFragment.GetRepeatPathNode(runActionButton, repeatPath.Split(','));
            }

            runActionButton.ActionResult = runActionButtonResult.Result;

            // Propagate results down to actions, also up to the group which is not handled here using the hidden field.
            foreach (Action item in runActionButton.Actions)
            {
                // Every action on the button reads the same XML result.
                item.DeserializeDataResults(runActionButtonResult.XmlResult);
            }

            // Set document properties.
            if (runActionButtonResult.Properties != null)
            {
                foreach (KeyValuePair<string, string> prop in runActionButtonResult.Properties)
                {
                    // Only properties that already exist on the project are updated. Unknown names
                    // are ignored, and if a name repeats, the first match is updated.
                    ProjectProperty wizProp = wizard.Properties.FirstOrDefault(p => p.Name == prop.Key);
                    if (wizProp != null)
                    {
                        wizProp.Value = prop.Value;
                    }
                }
            }
        }
    }
}
