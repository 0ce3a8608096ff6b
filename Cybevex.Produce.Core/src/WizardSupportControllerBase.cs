/*
 * Shared MVC actions for wizard controllers: formatting currency text, building the file-select
 * and save-prompt views, and returning sanitized help text for a question or a column. Each action
 * gets the per-request WizardSession through SessionBinder and finds questions on the session's
 * current page. For repeated layouts it narrows to a node by a comma-separated repeat path.
 * Subclasses supply the upload size limit and the workflow comment. The two help-text actions
 * catch every exception and return empty content.
 */
using Cybevex.Controller;
using Cybevex.Common;
using Cybevex.Extension.Datasource;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using Cybevex.Model;
using Cybevex.ViewModel.Core;
using System;
using System.Globalization;
using System.Diagnostics.CodeAnalysis;
using System.Web.Mvc;
using Question = Cybevex.QAWizard.Question;
using ActionResult = System.Web.Mvc.ActionResult;
using AnswerExpressionBuilder = Cybevex.QAWizard.AnswerExpressionBuilder;
using Column = Cybevex.QAWizard.Column;
using DatasourceQuestion = Cybevex.QAWizard.Design.DatasourceQuestion;
using ContentLibraryQuestion = Cybevex.QAWizard.Design.ContentLibraryQuestion;
using IContainer = Cybevex.QAWizard.IContainer;

namespace Cybevex.Produce
{
    /// <summary>
    /// Support controller for code that needs to be share between multiple wizards controllers
    /// </summary>
    public abstract class WizardSupportControllerBase : System.Web.Mvc.Controller
    {
        /// <summary>
        /// The value becomes SelectFile's MaxRequestLength unchanged, and is divided by 1024 and
        /// rounded for the size message.
        /// </summary>
        protected abstract int GetMaxiumUploadSize();
        /// <summary>
        /// SavePrompt calls this only when the session has a workflow and a non-empty task list
        /// state guid; a non-empty result replaces the file-name message.
        /// </summary>
        protected abstract string GetWorkflowComment(Guid taskListStateGuid);

        /// <summary>
        /// Used to format currency amounts according the numbersetting
        /// </summary>
        /// <param name="value">Amount to format</param>
        /// <param name="symbol">Currency symbol</param>
        /// <param name="positivePattern">Positive currency pattern ($n)</param>
        /// <param name="negativePattern">Negative currency pattern ($n)</param>
        /// <param name="decimalPlaces">Number of decimal places</param>
        /// <returns>Formatted amount</returns>
        [HttpGetOrRedirect]
        [SuppressMessage("Microsoft.Security", "CA3002:ReviewCodeForXssVulnerabilities", Justification = "Fixed")]
        public ContentResult FormatCurrency(string value, string symbol, int positivePattern, int negativePattern, int decimalPlaces)
        {
            // The current culture's NumberFormatInfo is used directly when it already matches, and
            // cloned otherwise, since the clone gives a writable copy and leaves the shared
            // culture unchanged.
            var culture = System.Globalization.CultureInfo.CurrentCulture.NumberFormat;
            if (culture.CurrencySymbol != symbol ||
                culture.CurrencyPositivePattern != positivePattern ||
                culture.CurrencyNegativePattern != negativePattern)
            {
                culture = (NumberFormatInfo)culture.Clone();
                culture.CurrencySymbol = symbol;
                culture.CurrencyPositivePattern = positivePattern;
                culture.CurrencyNegativePattern = negativePattern;
            }

            try
            {
                // The format string is built from decimalPlaces, so 2 gives "{0:C2}". For example,
                // "1234.5" with symbol "$" comes back as the amount in that culture's currency
                // pattern with two decimals.
                var amount = decimal.Parse(value, System.Globalization.NumberStyles.Currency, culture);
                return Content(string.Format(culture, "{0:C" + decimalPlaces.ToString() + "}", amount), "text/plain");
            }
            catch
            {
                // Text that does not parse as currency is sent back unchanged, so the client never
                // gets an error here.
                return Content(value, "text/plain");
            }
        }

        [HttpGet]
        public ActionResult SelectFile([ModelBinder(typeof(SessionBinder))] WizardSession wizard, string uploadType,
            Guid fragmentGuid, Guid questionId, string repeatPath, string logGuid, string qid)
        {
            var viewModel = new SelectFileViewModel();
            viewModel.FragmentGuid = fragmentGuid;
            viewModel.QuestionId = questionId;
            viewModel.UploadType = uploadType;
            viewModel.RepeatPath = repeatPath;
            viewModel.LogGuid = logGuid;
            viewModel.QID = qid;

            // Picking the file types and writing the message both depend on uploadType, which is
            // "data", "content" or "ink".
            var supportedFileTypes = GetSupportedFileTypes(wizard, fragmentGuid, questionId, repeatPath, uploadType);
            PrepareFileTypeMessage(viewModel, supportedFileTypes, uploadType);

            var uploadSize = GetMaxiumUploadSize();
            // The size is rounded away from zero, so 1536 gives 2 and 4096 gives 4.
            viewModel.SizeMsg = string.Format(Resources.Strings.FileSizeLarge, Math.Round((decimal)uploadSize / 1024, 0, MidpointRounding.AwayFromZero));
            viewModel.MaxRequestLength = uploadSize;

            return View(viewModel);
        }

        [HttpGet]
        public ActionResult SavePrompt([ModelBinder(typeof(SessionBinder))] WizardSession wizard)
        {
            var message = "";
            var viewModel = new SavePromptViewModel();

            if (wizard != null)
            {
                // The default in-progress file name may hold answer references, which are
                // evaluated against the session to build the suggested message.
                if (!string.IsNullOrEmpty(wizard.WizardModel.DefaultInProgressFileName))
                {
                    message = AnswerExpressionBuilder.EvaluateValidReferences(wizard.WizardModel.DefaultInProgressFileName, wizard, null, false);
                }

                // A workflow comment, when present, takes precedence over the evaluated file name.
                if (wizard.Workflow != null &&
                    wizard.Workflow.WorkflowModel.HasWorkflow &&
                    wizard.Workflow.TaskListStateGuid != Guid.Empty)
                {
                    var workflowComment = GetWorkflowComment(wizard.Workflow.TaskListStateGuid);
                    if (!string.IsNullOrEmpty(workflowComment))
                    {
                        message = workflowComment;
                    }
                }

                viewModel.SaveMessageDescription = message;
            }
            // A null session gives an empty view model, so the message stays blank.
            return View(viewModel);
        }


        [HttpGetOrRedirect]
        [SuppressMessage("Microsoft.Security", "CA3002:ReviewCodeForXssVulnerabilities", Justification = "Fixed")]
        [SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes", Justification = "Bad question")]
        [SuppressMessage("Microsoft.Usage", "CA2201:DoNotRaiseReservedExceptionTypes", Justification = "Bad question")]
        [SuppressMessage("Microsoft.Globalization", "CA1303:Do not pass literals as localized parameters", MessageId = "System.Web.Mvc.Controller.Content(System.String)", Justification = "From database")]
        public ContentResult GetHelpText([ModelBinder(typeof(SessionBinder))] WizardSession wizard, Guid fragmentGuid, Guid questionGuid, string repeatPath)
        {
            try
            {
                // Only the current page is searched. A missing question, a bad cast or a bad
                // repeat path all end in the catch below.
                var page = wizard.Pages[wizard.CurrentPageIndex];
                var question = page.FindQuestionDeep(fragmentGuid, questionGuid, null);
                Question repeatQuestion = null;

                // This action picks the repeat node only when repeatPath is non-empty, whereas
                // GetCurrentQuestion decides by whether the question has a LayoutRepeatParent.
                if (string.IsNullOrEmpty(repeatPath))
                {
                    repeatQuestion = question;
                }
                else
                {
                    repeatQuestion = (Question)question.WizardFragment.GetRepeatPathNode(question, repeatPath.Split(','));
                }

                // Line breaks are turned into <br /> after sanitizing, so the tags added here stay
                // in the output.
                return Content(HtmlParsing.Sanitize(repeatQuestion.HelpTextFormatted).Replace("\r\n", "<br />"));
            }
            catch
            {
                return Content("");
            }
        }

        [HttpGetOrRedirect]
        [SuppressMessage("Microsoft.Security", "CA3002:ReviewCodeForXssVulnerabilities", Justification = "Fixed")]
        [SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes", Justification = "Bad question")]
        [SuppressMessage("Microsoft.Globalization", "CA1303:Do not pass literals as localized parameters", MessageId = "System.Web.Mvc.Controller.Content(System.String)", Justification = "From database")]
        public ContentResult GetObjectHelpText([ModelBinder(typeof(SessionBinder))] WizardSession wizard, Guid objectId)
        {
            try
            {
                var page = wizard.Pages[wizard.CurrentPageIndex];
                // The search starts at the page and walks nested containers. A column that is not
                // found gives null, and the null dereference below returns empty content.
                var column = (Column)FindQAObject(wizard, objectId, page);
                return Content(HtmlParsing.Sanitize(column.ColumnModel.HelpText).Replace("\r\n", "<br />"));
            }
            catch
            {
                return Content("");
            }
        }

        private void PrepareFileTypeMessage(SelectFileViewModel model, string[] fileTypes, string uploadType)
        {
            //Generate the supported file extensions and message
            var extensions = "";
            var msg = "";
            // Entries are joined with ", ". The "*" wildcard is shown as the localized attachment
            // text rather than as an extension.
            for (var i = 0; i < fileTypes.Length; i++)
            {
                //If we have more than one extension, separate them with commas
                if (i > 0)
                {
                    extensions += ", ";
                }
                if (fileTypes[i] == "*")
                {
                    extensions += Resources.Strings.Attachment;
                }
                else
                {
                    extensions += fileTypes[i];
                }
            }

            //Add appropriate messages and extensions according to file types
            if (fileTypes.Length == 1)
            {
                // With one type, the list is placed into the single-file message, and
                // model.Extension stays unset. An "ink" or unknown type leaves msg empty, so the
                // message comes out blank.
                if (uploadType == "data")
                {
                    msg = Resources.Strings.SelectDataFileMsg;
                }
                else if (uploadType == "content")
                {
                    msg = Resources.Strings.SelectContentFileMsg;
                }
                extensions = string.Format(msg, extensions);
            }
            else
            {
                // Zero types also take this branch. For content with ".doc" and ".docx", Extension
                // becomes "(.doc, .docx)" and Message is the generic multiple-file text.
                if (uploadType == "data")
                {
                    msg = Resources.Strings.SelectDataMultipleFileMsg;
                }
                else if (uploadType == "content")
                {
                    msg = Resources.Strings.SelectContentMultipleFileMsg;
                }
                else if (uploadType == "ink")
                {
                    msg = Resources.Strings.SelectMultipleBackgroundImageMsg;
                }
                model.Extension = "(" + extensions + ")";
                extensions = msg;
            }

            model.Message = extensions;
        }

        /// <summary>
        /// Returns an array of file types supported by the given question
        /// </summary>
        /// <param name="wizard"></param>
        /// <param name="fragmentGuid"></param>
        /// <param name="questionId"></param>
        /// <param name="repeatPath"></param>
        /// <param name="uploadType"></param>
        /// <returns></returns>
        protected string[] GetSupportedFileTypes(WizardSession wizard, Guid fragmentGuid, Guid questionId, string repeatPath, string uploadType)
        {
            //Retrieve the supported file type array according to the upload type selected
            var supportedFileTypes = new string[0];
            // Finding the question depends on GetCurrentQuestion, so the session and repeat path
            // must resolve, or this throws before any type check.
            Cybevex.QAWizard.Design.Question question = GetCurrentQuestion(wizard, fragmentGuid, questionId, repeatPath).QuestionModel;

            if (uploadType == "data")
            {
                //Find the file types for this data question
                try
                {
                    // Any failure here, from the cast, the provider lookup or the split, is caught
                    // and returns the empty array.
                    var datasourceQuestion = (DatasourceQuestion)question;
                    var dataProvider = DataServiceController.GetDataServiceProviderName(datasourceQuestion.DataSourceGuid);
                    var connectors = Cybevex.ExtensionService.ExtensionService.GetDatasources();
                    // The first datasource whose key equals the provider name wins. Its
                    // comma-separated list is split as written, with no trimming.
                    foreach (var dataExcKvp in connectors)
                    {
                        //Search for the provider within the DataService dictionary
                        if (dataExcKvp.Key == dataProvider)
                        {
                            //Generate the file restriction and messages from the service type and file restriction of the connector
                            supportedFileTypes = ((IQueryProvidedData)dataExcKvp.Value).SupportedFileTypes().Split(',');
                            //Clear anything and exit loop once a matching service is found
                            break;
                        }
                    }
                }
                catch
                {
                    return supportedFileTypes;
                }
            }
            else if (uploadType == "content")
            {
                // Unlike the data branch, this cast is outside any try, so a question of another
                // type throws to the caller.
                var contentQuestion = (ContentLibraryQuestion)question;
                //Find the file restrictions for this content question
                switch (contentQuestion.ContentTypeRestriction)
                {
                    case ContentType.DocumentFragment:
                        supportedFileTypes = new string[] { ".doc", ".docx" };
                        break;
                    case ContentType.UnformattedText:
                        supportedFileTypes = new string[] { ".txt" };
                        break;
                    case ContentType.Image:
                    case ContentType.None:
                        // Extensions set on the question override the defaults. Without them,
                        // Image falls back to common image types and None to the "*" wildcard,
                        // meaning any file.
                        if (string.IsNullOrWhiteSpace(contentQuestion.ValidExtensions))
                        {
                            //Find additional valid extensions for this content question
                            //Set image message to generic
                            if (contentQuestion.ContentTypeRestriction == ContentType.Image)
                            {
                                supportedFileTypes = new string[] { ".bmp", ".gif", ".jpg", ".jpeg", ".png" };
                            }
                            else
                            {
                                supportedFileTypes = new string[] { "*" };
                            }
                        }
                        else
                        {
                            //Use the question's file types
                            supportedFileTypes = contentQuestion.ValidExtensions.Split(',');
                        }
                        break;
                    case ContentType.Audio:
                        supportedFileTypes = new string[] { ".wav", ".mp3" };
                        break;
                    // Other restrictions keep the empty array, so PrepareFileTypeMessage shows
                    // only the generic multiple-file message.
                    default:
                        //no file types just show generic message
                        break;
                }
            }
            else if (uploadType == "ink")
            {
                supportedFileTypes =
                    new string[] { ".bmp", ".gif", ".jpg", ".jpeg", ".png" };
            }

            return supportedFileTypes;
        }

        public Question GetCurrentQuestion(WizardSession wizard, Guid fragmentGuid, Guid questionId, string repeatPath)
        {
            // FindQuestionDeep is called with a null third argument, matching GetHelpText.
            var fragment = wizard.Pages[wizard.CurrentPageIndex].FindQuestionDeep(fragmentGuid, questionId, null);
            Question question = fragment;
            // Only repeated questions use repeatPath. For those it must be non-null, because it is
            // split before the repeat node is looked up.
            if (fragment.LayoutRepeatParent != null)
            {
                question = (Question)question.WizardFragment.GetRepeatPathNode(question, repeatPath.Split(','));
            }
            return question;
        }

        private object FindQAObject(WizardSession wiz, Guid objectId, object currentObject)
        {
            // Only containers are examined. A Column matches when it is also a container and its
            // ColumnGuid equals objectId. Otherwise the children are searched depth-first, and the
            // first match found is returned.
            if (currentObject is IContainer)
            {
                if (currentObject is Column && ((Column)currentObject).ColumnGuid == objectId)
                {
                    return currentObject;
                }

                foreach (var node in ((IContainer)currentObject).Children)
                {
                    var result = FindQAObject(wiz, objectId, node);

                    if (result != null)
                    {
                        return result;
                    }
                }
            }

            return null;
        }
    }
}
