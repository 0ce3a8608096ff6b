/*
 * Abstract MVC controller whose actions serve a search view, autocomplete lists and grid JSON for
 * datasource questions inside a wizard session. Each action gets the session through SessionBinder
 * and finds the question on the session's current page by fragment and question GUIDs. A
 * comma-separated repeat path can then pick one instance of a repeated question. Search and Grid
 * build a view model through the service locator, while the autocomplete actions read values
 * straight from the question. A missing session gives an empty response of the action's type
 * rather than an error.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Web.Mvc;
using Cybevex.QAWizard;
using Cybevex.Controller;
using Cybevex.ViewModel.Core;
using Cybevex.ViewModel.Core.ServiceModule;
using Talrarix.MvcControllers;
using Microsoft.Practices.ServiceLocation;
using Newtonsoft.Json.Linq;
using ActionResult = System.Web.Mvc.ActionResult;

namespace Cybevex.Produce
{
    public abstract class DataControllerBase : System.Web.Mvc.Controller
    {
        [HttpGet]
        public ActionResult Search(
            [ModelBinder(typeof(SessionBinder))] WizardSession wizard,
            Guid fragmentGuid,
            Guid questionGuid,
            string repeatPath,
            string data,
            string selectedIndex,
            [ModelBinder(typeof(KeyFieldBinder))] List<KeyFieldValue> keyFields)
        {
            // Without a session there is no question to show, so an empty body is returned instead
            // of a view.
            if (wizard == null)
            {
                return Content(string.Empty);
            }

            // The lookup is limited to the page at CurrentPageIndex, and the cast assumes the
            // GUIDs name a DatasourceQuestion.
            var question = (DatasourceQuestion)wizard.Pages[wizard.CurrentPageIndex].FindQuestionDeep(fragmentGuid, questionGuid, null);

            if (!string.IsNullOrEmpty(repeatPath))
            {
                // The path is split on commas, so "0,2" gives ["0","2"], and the fragment resolves
                // the matching repeated instance, which replaces the question found above.
                question = (DatasourceQuestion)question.WizardFragment.GetRepeatPathNode(question, repeatPath.Split(','));
            }
            
            // The request values are set after the factory builds the model, and Init runs last so
            // that it sees them.
            var model = ServiceLocator.Current.GetInstance<IViewModelFactory>().Create<DataSearchQuestionViewModel>(question);
            model.SelectionField = data;
            model.CurrentSelectedIndex = selectedIndex;
            model.CurrentKeyFields = keyFields;
            model.Init();

            return View(model);
        }

        [ValidateInput(false)]
        [HttpGet]
        public ActionResult AutoComplete(
            [ModelBinder(typeof(SessionBinder))] WizardSession wizard,
            string term, Guid fragmentGuid, Guid questionId, string logGuid, string repeatPath)
        {
            var noDuplicatesResult = new List<string>();
            if (wizard == null)
            {
                return Json(noDuplicatesResult, JsonRequestBehavior.AllowGet);
            }

            var question = GetCurrentDataSourceQuestion(wizard, fragmentGuid, questionId, logGuid, repeatPath);

            try
            {
                // A failure while reading or filtering is swallowed, and whatever matched before
                // it is still returned as a JSON array.
                var initialResult = (List<object>)question.OutputValues(question.DatasourceQuestionModel.DisplayField, false);
                
                foreach (var m in initialResult)
                {
                    // This is a case-insensitive substring match, so the term "an" keeps "Anna"
                    // and "Dan" but not "Bob".
                    if (m.ToString().IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0)
                    {
                        noDuplicatesResult.Add(m.ToString());
                    }
                }
            }
            catch
            {
            }

            return Json(noDuplicatesResult, JsonRequestBehavior.AllowGet);
        }

        [ValidateInput(false)]
        [HttpGet]
        public ActionResult AutoCompleteUserEnteredToDataFilter(
            [ModelBinder(typeof(SessionBinder))] WizardSession wizard,
            string term, 
            Guid fragmentGuid, 
            Guid questionId, 
            string logGuid, 
            string repeatPath)
        {
            var noDuplicatesResult = new List<string>();
            if (wizard == null)
            {
                return Json(noDuplicatesResult, JsonRequestBehavior.AllowGet);
            }

            var question = GetCurrentDataSourceQuestion(wizard, fragmentGuid, questionId, logGuid, repeatPath);
            // The term is handed to the question before its values are read, so any narrowing
            // happens there, and every returned value is passed on without filtering here.
            question.UserEntered = term;
            try
            {
                var result = (List<object>)question.OutputValues(question.DatasourceQuestionModel.DisplayField, false);

                foreach (var item in result)
                {
                    noDuplicatesResult.Add(item.ToString());
                }
            }
            catch (Exception)
            {
            }

            return Json(noDuplicatesResult, JsonRequestBehavior.AllowGet);
        }

        [AllowAnonymous]
        [HttpGet]
        public ActionResult Grid(
            [ModelBinder(typeof(SessionBinder))] WizardSession wizard,
            Guid fragmentGuid,
            Guid questionGuid,
            string repeatPath,
            bool resetData)
        {
            string json = null;
            if (wizard != null)
            {
                var question = (DatasourceQuestion)wizard.Pages[wizard.CurrentPageIndex].FindQuestionDeep(fragmentGuid, questionGuid, null);

                if (!string.IsNullOrEmpty(repeatPath))
                {
                    question = (DatasourceQuestion)question.WizardFragment.GetRepeatPathNode(question, repeatPath.Split(','));
                }
                
                if (resetData)
                {
                    // The cache is cleared before the view model is built, so the model is not
                    // made from what was cached before the reset.
                    question.DataSource.ClearCacheAndExpectChange();
                }

                var model = ServiceLocator.Current.GetInstance<IViewModelFactory>().Create<DataGridQuestionViewModel>(question);
                // The JSON layout is left to the subclass, which also receives the user's GUID.
                json = CreateJsonGrid(model, wizard.UserGuid).ToString();
            }
            else
            {
                // Empty columns and data arrays keep the response valid JSON when there is no
                // session.
                json = "{\"columns\":[], \"data\":[]}";
            }

            return Content(json, "application/json; charset=utf-8");
        }

        protected abstract JObject CreateJsonGrid(DataGridQuestionViewModel model, Guid userGuid);

        /// <summary>
        /// Both autocomplete actions use this lookup, and it returns null when the found question
        /// is not a DatasourceQuestion.
        /// </summary>
        private DatasourceQuestion GetCurrentDataSourceQuestion(WizardSession wiz, Guid fragmentGuid, Guid questionId, string logGuid, string repeatPath)
        {
            var q = wiz.Pages[wiz.CurrentPageIndex].FindQuestionDeep(fragmentGuid, questionId, null);
            if (!(q is DatasourceQuestion))
            {
                return null;
            }

            // The repeat path is applied only when the question has a layout repeat parent,
            // whereas Search and Grid go by whether repeatPath is empty.
            if (q.LayoutRepeatParent != null)
            {
                q = (Question)q.WizardFragment.GetRepeatPathNode(q, repeatPath.Split(','));
            }
            return ((DatasourceQuestion)q);
        }

        /// <summary>
        /// The finished menu item's link keeps href "#", and its handler calls a client-side wiz
        /// function and returns false.
        /// </summary>
        protected string GenerateActionItem(string actionUrl, string text, string message = null)
        {
            string clickEvent = "";
            // Values inside the single-quoted script arguments are JavaScript-encoded first, and
            // the whole script is attribute-encoded later because it sits in a double-quoted
            // onclick.
            string rootUrl = HttpUtility.JavaScriptStringEncode(Url.Content("~/"));
            string encodedActionUrl = HttpUtility.JavaScriptStringEncode(actionUrl);
            // When a message is given, doAction gets it ahead of the root and action URLs; without
            // one, goToAction gets only the two URLs.
            if (!string.IsNullOrEmpty(message))
            {
                clickEvent = "wiz.doAction('" + HttpUtility.JavaScriptStringEncode(message) + "', '" + rootUrl + "', '" + encodedActionUrl + "'); return false;";
            }
            else
            {
                clickEvent = "wiz.goToAction('" + rootUrl + "', '" + encodedActionUrl + "'); return false;";
            }

            // The link text is HTML-encoded, so "A & B" renders as "A &amp; B".
            return String.Format(
                "<li role=\"presentation\"><a role=\"menuitem\" href=\"#\" onclick=\"{0}\">{1}</a></li>",
                HttpUtility.HtmlAttributeEncode(clickEvent),
                HttpUtility.HtmlEncode(text));
        }
    }
}
