/*
 * Builds an HTML summary of a wizard session by filling placeholders in HTML templates that are
 * embedded as resources. GenerateSummary loads one SummaryTemplate set, either screen or print,
 * and walks the session's pages in order. It applies the exclusion lists, page visibility and
 * per-page summary settings, then passes each included page's layout to SummarizeLayoutChildren.
 * That method recurses through questions and containers and renders each answer according to its
 * question type. Repeated sections become rows and columns, and images are sized and embedded as
 * base64 by SummarizeImageFragment. The session, settings and stopping page are fixed at
 * construction and only read, so one instance can produce several summaries.
 */
using Cybevex.Model;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Text;
using Cybevex.QAWizard.Design.Summary;
using Cybevex.Common;
using Microsoft.Practices.ServiceLocation;
using Cybevex.QAWizard.Resources;
using Cybevex.QAWizard.Design;

namespace Cybevex.QAWizard.Summary
{
    /// <summary>
    /// The entry point is GenerateSummary. The other methods are private helpers it reaches through
    /// SummarizeLayoutChildren, and the data service is resolved through ServiceLocator.Current
    /// whenever one of them needs it.
    /// </summary>
    [Serializable]
    public class FormSummarizer
    {
        /// <summary>
        /// Selects the template family. Print reads the "PrintSummary…" resources and also fills
        /// the project name, user and generated-time placeholders. Screen reads the "HtmlSummary…"
        /// resources.
        /// </summary>
        public enum SummaryType
        {
            Screen = 0,
            Print = 1
        }

        /// <summary>
        /// These default maximum image box sizes are parsed to 250 wide and 150 high in
        /// SummarizeImageFragment. They apply unless the question's ImageSettings give a positive
        /// MaxHeight or MaxWidth.
        /// </summary>
        private const string OVERRIDE_WIDTH = "250";
        private const string OVERRIDE_HEIGHT = "150";

        /// <summary>
        /// Controls page exclusion, the collapsible default, page links, validation classes,
        /// comments, the choice listing mode, the list separator and password display.
        /// </summary>
        private FormSummarySettings m_SummarySettings;
        private WizardSession m_WizardSession;
        /// <summary>
        /// Compared with each session page when UpToCurrentPageOnly is set. The loop stops on
        /// reaching it, so this page and every page after it are left out.
        /// </summary>
        private Page m_CurrentPage;

        public FormSummarizer(WizardSession wizardSession, Cybevex.QAWizard.Design.Summary.FormSummarySettings summarySettings, 
            Page currentPage)
        {
            m_WizardSession = wizardSession;
            m_SummarySettings = summarySettings;
            m_CurrentPage = currentPage;
        }

        /// <summary>
        /// Returns the body template with {{summarycontent}} replaced by the concatenated fragments
        /// of the included pages. With no pages, or every page skipped, that placeholder becomes an
        /// empty string.
        /// </summary>
        public string GenerateSummary(SummaryType summaryType = SummaryType.Screen)
        {
            // A new template is built on each call, so every summary re-reads all of its embedded
            // HTML resources.
            var template = new SummaryTemplate(summaryType);

            var body = template.Body;

            if (summaryType == SummaryType.Print)
            {
                // Print only. The user name is looked up from the session's user guid, and every
                // value is HTML-encoded before it goes into the HTML body.
                var userName = ServiceLocator.Current.GetInstance<IDataService>().GetUserName(m_WizardSession.UserGuid);
                body = body.Replace("{{projectname}}", WebUtility.HtmlEncode(m_WizardSession.WizardModel.Name));
                body = body.Replace("{{projectuser}}", WebUtility.HtmlEncode(userName));
                // Uses local time from DateTime.Now with a day, abbreviated month, four-digit
                // year, 12-hour clock and AM/PM designator, all formatted under the current
                // culture.
                body = body.Replace("{{projectgenerated}}", WebUtility.HtmlEncode(string.Format("{0:d MMM yyyy h:mm tt}", DateTime.Now)));
            }

            string htmlField = string.Empty;
            // pageNumber is the page's index in m_WizardSession.Pages. It counts excluded,
            // childless and omitted pages too. For example, if the second page is excluded, the
            // third page still gets 2 for {{pageid}} and {{pagenavid}}.
            int pageNumber = 0;

            foreach (Page page in m_WizardSession.Pages)
            {
                // When this break fires, the current page and all later pages are left out.
                // pageNumber is not advanced, which no longer matters because the loop ends.
                if (m_SummarySettings.UpToCurrentPageOnly && page == m_CurrentPage)
                {
                    break;
                }

                // A page can be excluded by model name or by page guid, and either list may be
                // null. Both exclusion paths advance pageNumber themselves because continue skips
                // the increment at the end of the loop.
                if (m_SummarySettings.ExcludedPageNames != null && m_SummarySettings.ExcludedPageNames.Contains(page.PageModel.Name))
                {
                    pageNumber += 1;
                    continue;
                }
                if (m_SummarySettings.ExcludedPages != null && m_SummarySettings.ExcludedPages.Contains(page.PageModel.PageGuid))
                {
                    pageNumber += 1;
                    continue;
                }

                // A page whose Children is null produces no HTML but still takes up a page number.
                if (page.Children != null)
                {
                    // The net effect is Summary.Include ?? IsVisible. An explicit false hides a
                    // visible page, an explicit true brings in a hidden page, and an unset value
                    // keeps the page's visibility.
                    var includePage = page.IsVisible;
                    var isCollapsible = false;

                    string viewTitle = null;

                    if (page.PageModel.Summary != null)
                    {
                        if (includePage && page.PageModel.Summary.Include.HasValue && !page.PageModel.Summary.Include.Value)
                        {
                            includePage = false;
                        }
                        else if (!includePage && page.PageModel.Summary.Include.HasValue && page.PageModel.Summary.Include.Value)
                        {
                            includePage = true;
                        }

                        // isCollapsible means "the page disagrees with the global default". It is
                        // true only when the page's Collapsible is set to the opposite of
                        // CollapsiblePages. For example, global true with page false gives
                        // isCollapsible true.
                        if (m_SummarySettings.CollapsiblePages && page.PageModel.Summary.Collapsible.HasValue && !page.PageModel.Summary.Collapsible.Value ||
                            !m_SummarySettings.CollapsiblePages && page.PageModel.Summary.Collapsible.HasValue && page.PageModel.Summary.Collapsible.Value)
                        {
                            isCollapsible = true;
                        }

                        // A custom summary title is evaluated only for included pages. It goes
                        // through AnswerExpressionBuilder.EvaluateValidReferences with the page's
                        // fragment and repeat parent, the same call used for the name fallback
                        // below.
                        if (includePage && (!string.IsNullOrEmpty(page.PageModel.Summary.Title)))
                        {
                            viewTitle = AnswerExpressionBuilder.EvaluateValidReferences(page.PageModel.Summary.Title, page.WizardFragment, page.LayoutRepeatParent);
                        }
                    }

                    if (includePage)
                    {
                        if (viewTitle == null)
                            viewTitle = AnswerExpressionBuilder.EvaluateValidReferences(page.PageModel.Name, page.WizardFragment, page.LayoutRepeatParent);

                        string pageHtml = string.Empty;
                        // This test is an exclusive-or of the global setting and the page
                        // override, so the collapsible template is chosen when Collapsible ??
                        // CollapsiblePages is true. Global false with page true gives a
                        // collapsible page, and global true with page false gives the plain one.
                        if (m_SummarySettings.CollapsiblePages && !isCollapsible ||
                            !m_SummarySettings.CollapsiblePages && isCollapsible)
                        {
                            pageHtml = template.PageCollapsible;
                        }
                        else
                        {
                            pageHtml = template.Page;
                        }

                        string pageLinkHtml = string.Empty;
                        // A link is added only for pages that are actually visible. A hidden page
                        // brought in by Summary.Include gets no link even when IncludePageLinks is
                        // on. The link carries the page index, for example "3" for the fourth
                        // session page.
                        if (m_SummarySettings.IncludePageLinks && page.IsVisible)
                        {
                            pageLinkHtml = template.PageLink;
                            pageLinkHtml = pageLinkHtml.Replace("{{pagenavid}}", pageNumber.ToString());
                        }

                        var validClass = "default";
                        // "danger" is used only when validation checking is enabled and the page
                        // reports invalid. Otherwise the page keeps "default".
                        if (m_SummarySettings.EnableValidationCheck && !page.IsValid)
                        {
                            validClass = "danger";
                        }

                        // Builds the questions HTML for the page's layout tree. isRepeat starts as
                        // false here.
                        string questions = SummarizeLayoutChildren(page.Children, template);

                        // A page whose questions render to empty or whitespace is dropped
                        // entirely, heading included. Its number is still consumed, so later page
                        // ids keep their session index.
                        if (!string.IsNullOrWhiteSpace(questions))
                        {
                            // The title is sanitized rather than encoded. The questions are
                            // already complete HTML and are substituted last, so their text is not
                            // scanned for the page placeholders.
                            pageHtml = pageHtml.Replace("{{summarypagename}}", HtmlParsing.Sanitize(viewTitle))
                                .Replace("{{pagevalidationclass}}", validClass)
                                .Replace("{{pagelink}}", pageLinkHtml)
                                .Replace("{{pageid}}", pageNumber.ToString())
                                .Replace("{{summaryquestions}}", questions);

                            htmlField += pageHtml;
                        }
                    }
                }
                // Shared increment for pages that were processed or skipped without a continue,
                // keeping pageNumber equal to the loop index.
                pageNumber += 1;
            }

            body = body.Replace("{{summarycontent}}", htmlField);

            return body;
        }

        /// <summary>
        /// Returns the concatenated HTML for the given nodes in order. Questions are rendered,
        /// IContainer nodes are recursed into, and any other node adds nothing. isRepeat is true
        /// only inside a repeating-section column, where it selects the repeat value template and
        /// blanks left-positioned labels.
        /// </summary>
        private string SummarizeLayoutChildren(IEnumerable<ILayoutNode> children, SummaryTemplate summaryTemplate, bool isRepeat = false)
        {
            string sRetVal = string.Empty;
            foreach (ILayoutNode layoutNode in children)
            {
                if (layoutNode is Question)
                {
                    Question q = ((Question)layoutNode);
                    // Inclusion starts from the question's visibility and is then narrowed by type
                    // and adjusted by the question's Summary.Include setting.
                    bool includeQuestion = q.IsVisible;
                    // The stripped question text is decoded here because it is re-encoded once
                    // where the label is substituted below. That avoids entities such as &amp;
                    // showing up double-encoded.
                    string viewTitle = System.Net.WebUtility.HtmlDecode(q.TextHtmlStripped);
                    bool isExtendedSettingsEnabled = false;
                    string commentsHtml = string.Empty;
                    string commentsLinkHtml = string.Empty;

                    // Display-only types are excluded by default, and so is any button that is not
                    // a toggle. A Summary.Include rule below can still bring them back.
                    switch (q.QuestionModel.QuestionTypeID)
                    {
                        case QuestionType.QuestionTypeEnum.Chart:
                        case QuestionType.QuestionTypeEnum.Label:
                        case QuestionType.QuestionTypeEnum.Summary:
                        case QuestionType.QuestionTypeEnum.Image:
                        case QuestionType.QuestionTypeEnum.Validator:
                        case QuestionType.QuestionTypeEnum.RunActionButton:
                            includeQuestion = false;
                            break;
                        case QuestionType.QuestionTypeEnum.Button:
                            if (((Cybevex.QAWizard.Design.ButtonQuestion)q.QuestionModel).ButtonType != ButtonType.Toggle)
                            {
                                includeQuestion = false;
                            }
                            break;
                    }

                    // Summary.Include adjusts the default. Visible admits an excluded question
                    // when it is visible, Active admits it when it is active, Include admits it
                    // unconditionally, and Exclude removes an included one.
                    // isExtendedSettingsEnabled records that one of the first three rules decided
                    // inclusion, even when that rule still leaves the question out.
                    if (q.QuestionModel.Summary != null)
                    {
                        if (!includeQuestion && q.QuestionModel.Summary.Include == QuestionSummarySettings.QuestionSummaryInclude.Visible)
                        {
                            includeQuestion = q.IsVisible;
                            isExtendedSettingsEnabled = true;
                        }

                        if (!includeQuestion && q.QuestionModel.Summary.Include == QuestionSummarySettings.QuestionSummaryInclude.Active)
                        {
                            includeQuestion = q.IsActive;
                            isExtendedSettingsEnabled = true;
                        }

                        if (!includeQuestion && q.QuestionModel.Summary.Include == QuestionSummarySettings.QuestionSummaryInclude.Include)
                        {
                            includeQuestion = true;
                            isExtendedSettingsEnabled = true;
                        }
                        else if (includeQuestion && q.QuestionModel.Summary.Include == QuestionSummarySettings.QuestionSummaryInclude.Exclude)
                        {
                            includeQuestion = false;
                        }

                        // A custom question title replaces the stripped text. It is not decoded
                        // like that text, so it is encoded exactly once at the label substitution
                        // below.
                        if (includeQuestion && (!string.IsNullOrEmpty(q.QuestionModel.Summary.Title)))
                        {
                            viewTitle = AnswerExpressionBuilder.EvaluateValidReferences(q.QuestionModel.Summary.Title, q.WizardFragment,
                                q.LayoutRepeatParent);
                        }
                    }

                    if (includeQuestion)
                    {
                        // Comments are added only when IncludeComments is on and the question has
                        // at least one comment. The commenter name, timestamp and text are each
                        // HTML-encoded into one QuestionComment fragment per comment, in list
                        // order.
                        if (m_SummarySettings.IncludeComments && q.Comments != null && q.Comments.Count > 0)
                        {
                            string commentsContent = string.Empty;
                            foreach (Comment comment in q.Comments)
                            {
                                commentsContent += summaryTemplate.QuestionComment.Replace("{{commentername}}", WebUtility.HtmlEncode(comment.CommenterName))
                                    .Replace("{{commentdatetime}}", WebUtility.HtmlEncode(comment.TimeStamp.ToString()))
                                    .Replace("{{commenttext}}", WebUtility.HtmlEncode(comment.CommentText));
                            }

                            // The link and the comments block share one prefix, so the link can
                            // point at its block. For example, a question with ID 42 gets "Q42".
                            string commentsPrefix = string.Concat("Q", q.QuestionModel.ID.ToString());
                            commentsLinkHtml = summaryTemplate.QuestionCommentsLink.Replace("{{prefix}}", commentsPrefix);
                            commentsHtml = summaryTemplate.QuestionComments.Replace("{{prefix}}", commentsPrefix).Replace("{{commentscontent}}", commentsContent);
                        }

                        // The localized no-answer fragment is the fallback. It stays whenever a
                        // type branch finds no value, or when the branch throws before assigning
                        // an answer.
                        string answer = summaryTemplate.QuestionNoAnswer;

                        // Any exception in the type-specific rendering is swallowed. The question
                        // is still emitted with whatever answer was assigned before the failure.
                        // For example, a null or non-boolean button value leaves the no-answer
                        // text.
                        try
                        {
                            switch (q.QuestionModel.QuestionTypeID)
                            {
                                case QuestionType.QuestionTypeEnum.Chart:
                                case QuestionType.QuestionTypeEnum.Summary:
                                case QuestionType.QuestionTypeEnum.Image:
                                    // Charts, summaries and images reach this switch only when a
                                    // Summary.Include rule admitted them. They then show their
                                    // Value HTML-encoded. Labels use Sanitize instead, so their
                                    // permitted markup survives.
                                    if (isExtendedSettingsEnabled)
                                    {
                                        if (!string.IsNullOrWhiteSpace(q.Value?.ToString()))
                                        {
                                            answer = WebUtility.HtmlEncode(q.Value.ToString());
                                        }
                                    }
                                    break;
                                case QuestionType.QuestionTypeEnum.Label:
                                    if (isExtendedSettingsEnabled)
                                    {
                                        if (!string.IsNullOrWhiteSpace(q.Value?.ToString()))
                                        {
                                            answer = HtmlParsing.Sanitize(q.Value.ToString());
                                        }
                                    }
                                    break;

                                // Image content is taken from ContentData held on the prompt when
                                // present, and is otherwise fetched as the stored content item's
                                // binary. If the fetch returns null, the answer stays the
                                // no-answer fragment.
                                case QuestionType.QuestionTypeEnum.ContentLibrary:
                                    var contentQuestion = (Cybevex.QAWizard.Design.ContentLibraryQuestion)q.QuestionModel;
                                    var contentPrompt = (ContentLibraryQuestion)q;
                                    if (contentQuestion.ContentTypeRestriction == ContentType.Image)
                                    {
                                        if (contentPrompt.ContentData != null)
                                        {
                                            byte[] returnData = (byte[])contentPrompt.ContentData;
                                            answer = SummarizeImageFragment(q, summaryTemplate, answer,
                                                contentQuestion.AttachmentFileName, returnData);
                                        }
                                        else
                                        {
                                            Cybevex.Model.ContentItem contentItem;
                                            // contentItem is read only when bytes came back.
                                            // GetContentItemImageBytes returns bytes only for a
                                            // non-null item, so the "Name.Extension" concatenation
                                            // never sees a null item.
                                            byte[] returnData = GetContentItemImageBytes(contentPrompt, out contentItem);
                                            if (returnData != null)
                                            {
                                                answer = SummarizeImageFragment(q, summaryTemplate, answer,
                                                    string.Concat(contentItem.Name, ".", contentItem.Extension), returnData);
                                            }
                                        }
                                    }
                                    else if (contentQuestion.ContentTypeRestriction == ContentType.DocumentFragment ||
                                        contentQuestion.ContentTypeRestriction == ContentType.Attachment ||
                                        contentQuestion.ContentTypeRestriction == ContentType.Audio)
                                    {
                                        if (!string.IsNullOrEmpty(contentPrompt.UploadedFileName))
                                        {
                                            answer = WebUtility.HtmlEncode(contentPrompt.UploadedFileName);
                                        }
                                    }
                                    else if (contentQuestion.ContentTypeRestriction == ContentType.None)
                                    {
                                        // With no content restriction, the uploaded file name is
                                        // preferred and the question Value cast to string is the
                                        // fallback. Both are encoded.
                                        answer = !string.IsNullOrEmpty(contentPrompt.UploadedFileName) ? WebUtility.HtmlEncode(contentPrompt.UploadedFileName) : WebUtility.HtmlEncode((string)contentPrompt.Value);
                                    }
                                    break;
                                case QuestionType.QuestionTypeEnum.Ink:
                                    // The flattened ink image is converted straight to base64 and
                                    // sent to the string overload under the fixed name "Ink
                                    // Question". If the conversion throws, the outer catch leaves
                                    // the no-answer text.
                                    string base64Image = Convert.ToBase64String(((InkQuestion)q).FlattenedImage);
                                    answer = SummarizeImageFragment(q, summaryTemplate, answer, "Ink Question", base64Image);
                                    break;

                                case QuestionType.QuestionTypeEnum.Datasource:
                                    var datasourcequestion = ((DatasourceQuestion)q);
                                    string structuredresponse = string.Empty;

                                    // A multi-selection datasource shows
                                    // GetDatasourceDisplayText, which is a "none selected" or "N
                                    // selected" string rather than the row value. A
                                    // single-selection datasource with an image display type
                                    // renders the selected row's first three columns.
                                    if (((DatasourceQuestion)q).DatasourceQuestionModel.SelectionType == SelectionType.Multiple)
                                    {
                                        // For multiple selection, the display text replaces any
                                        // row rendering. An empty string from
                                        // GetDatasourceDisplayText falls through to the
                                        // DisplayField fallback below.
                                        string selectiontext = GetDatasourceDisplayText(datasourcequestion);
                                        if (selectiontext != "")
                                        {
                                            structuredresponse = WebUtility.HtmlEncode(selectiontext);
                                        }
                                    }
                                    else
                                    {
                                        // Only TileButton and DataGrid display types with a
                                        // selected row produce a structured row. Every other
                                        // single-selection display type leaves structuredresponse
                                        // empty and uses the DisplayField fallback.
                                        switch (((DatasourceQuestion)q).DatasourceQuestionModel.DisplayType)
                                        {
                                            case QuestionDisplayType.TileButton:
                                            case QuestionDisplayType.DataGrid:
                                                if (datasourcequestion.SelectedIndex >= 0)
                                                {
                                                    // The first column is read outside the inner try. If
                                                    // reading it throws, the outer catch keeps the
                                                    // no-answer text for the whole question.
                                                    structuredresponse = summaryTemplate.DatabaseRow.Replace("{{col1}}", WebUtility.HtmlEncode(datasourcequestion.DataSource.ColumnValue(0).ToString()));
                                                    // If reading the second or third column throws, the
                                                    // placeholders still present are blanked. When the
                                                    // second column succeeds and the third throws,
                                                    // {{col2}} already holds its value and only {{col3}}
                                                    // ends up empty.
                                                    try
                                                    {
                                                        structuredresponse = structuredresponse.Replace("{{col2}}", WebUtility.HtmlEncode(datasourcequestion.DataSource.ColumnValue(1).ToString()));
                                                        structuredresponse = structuredresponse.Replace("{{col3}}", WebUtility.HtmlEncode(datasourcequestion.DataSource.ColumnValue(2).ToString()));
                                                    }
                                                    catch
                                                    {
                                                        structuredresponse = structuredresponse.Replace("{{col2}}", "").Replace("{{col3}}", "");
                                                    }
                                                }
                                                break;
                                        }
                                    }
                                    // The fallback shows the DisplayField output for the selected
                                    // index, encoded. It applies only when a row is selected and a
                                    // display field is configured, and otherwise the no-answer
                                    // text remains.
                                    if (structuredresponse != string.Empty)
                                    {
                                        answer = structuredresponse;
                                    }
                                    else if (datasourcequestion.SelectedIndex >= 0 &&
                                        !string.IsNullOrWhiteSpace(datasourcequestion.DatasourceQuestionModel.DisplayField))
                                    {
                                        answer = WebUtility.HtmlEncode(datasourcequestion.OutputValue(datasourcequestion.SelectedIndex,
                                            datasourcequestion.DatasourceQuestionModel.DisplayField, true).ToString());
                                    }
                                    break;

                                // The button's own Title, when set, overrides the label. It is
                                // encoded once at substitution like any other title.
                                case QuestionType.QuestionTypeEnum.Button:
                                    var button = (Cybevex.QAWizard.Design.ButtonQuestion)q.QuestionModel;
                                    if (!string.IsNullOrEmpty(button.Title))
                                    {
                                        viewTitle = button.Title;
                                    }

                                    // The value must parse as a boolean. True shows the localized
                                    // On in the selected template, and false shows Off in the
                                    // unselected template.
                                    if (bool.Parse(q.Value.ToString()))
                                    {
                                        answer = summaryTemplate.MultiChoiceSelected.Replace("{{selectedanswer}}", Strings.On);
                                    }
                                    else
                                    {
                                        answer = summaryTemplate.MultiChoiceUnselected.Replace("{{unselectedanswer}}", Strings.Off);
                                    }
                                    break;

                                // A question-level ShowAll, when set, overrides the global
                                // IncludeAllChoices for this question only.
                                case QuestionType.QuestionTypeEnum.GroupLogic:
                                    bool includeAllChoices = m_SummarySettings.IncludeAllChoices;
                                    if (q.QuestionModel.Summary?.ShowAll.HasValue == true)
                                        includeAllChoices = q.QuestionModel.Summary.ShowAll.Value;

                                    // Every answer is listed, joined by ListSeparator, and marked
                                    // with the selected or unselected template. For example,
                                    // choices A (selected), B and C give Selected(A), sep,
                                    // Unselected(B), sep, Unselected(C).
                                    if (includeAllChoices)
                                    {
                                        string mcqAnswers = "";
                                        foreach (var mcqAnswer in q.Answers)
                                        {
                                            // The separator is added before each item except the
                                            // first, by checking whether anything has been
                                            // accumulated yet.
                                            if (!string.IsNullOrEmpty(mcqAnswers))
                                            {
                                                mcqAnswers += m_SummarySettings.ListSeparator;
                                            }
                                            var ans = (GroupLogicAnswer)mcqAnswer;
                                            if (mcqAnswer.Selected)
                                            {
                                                mcqAnswers += summaryTemplate.MultiChoiceSelected.Replace("{{selectedanswer}}", HtmlParsing.Sanitize(ans.DisplayTextFormatted));
                                            }
                                            else
                                            {
                                                mcqAnswers += summaryTemplate.MultiChoiceUnselected.Replace("{{unselectedanswer}}", HtmlParsing.Sanitize(ans.DisplayTextFormatted));
                                            }
                                        }
                                        answer = mcqAnswers;
                                    }
                                    else
                                    {
                                        // Only selected answers are listed here, each in the
                                        // MultiChoiceUnselected template and joined by
                                        // ListSeparator.
                                        string mcqAnswers = "";

                                        foreach (var mcqAnswer in q.FindSelectedAnswers())
                                        {
                                            if (!string.IsNullOrEmpty(mcqAnswers))
                                            {
                                                mcqAnswers += m_SummarySettings.ListSeparator;
                                            }
                                            var ans = (GroupLogicAnswer)mcqAnswer;
                                            mcqAnswers += summaryTemplate.MultiChoiceUnselected.Replace("{{unselectedanswer}}", HtmlParsing.Sanitize(ans.DisplayTextFormatted));
                                        }

                                        // If nothing is selected, answer stays the no-answer
                                        // fragment. It is still wrapped in the MultiChoice
                                        // template below.
                                        if (!string.IsNullOrEmpty(mcqAnswers))
                                        {
                                            answer = mcqAnswers;
                                        }
                                    }

                                    // Both listing modes, and the empty case, end up inside the
                                    // MultiChoice container template.
                                    answer = summaryTemplate.MultiChoice.Replace("{{multichoiceanswers}}", answer);
                                    break;

                                // UserPrompt values are rendered only when non-blank. Currency
                                // uses the question's currency string, password is masked unless
                                // ShowPasswordText is on, and all other types try a format string,
                                // then a date, then the raw text.
                                case QuestionType.QuestionTypeEnum.UserPrompt:
                                    if (!string.IsNullOrWhiteSpace(q.Value?.ToString()))
                                    {
                                        var userPromptQuestion = (UserPromptQuestion)q;
                                        if (userPromptQuestion.UserPromptQuestionModel.ValidationType == ValidationType.Currency)
                                        {
                                            answer = System.Net.WebUtility.HtmlEncode(userPromptQuestion.ValueAsCurrencyString);
                                        }
                                        else if (userPromptQuestion.UserPromptQuestionModel.ValidationType == ValidationType.Password)
                                        {
                                            if (!string.IsNullOrEmpty(userPromptQuestion.Value.ToString()))
                                            {
                                                if (m_SummarySettings.ShowPasswordText)
                                                {
                                                    answer = System.Net.WebUtility.HtmlEncode(userPromptQuestion.Value.ToString());
                                                }
                                                else
                                                {
                                                    // The mask is a fixed four asterisks, whatever the
                                                    // length of the password.
                                                    answer = "****";
                                                }
                                            }
                                        }
                                        else
                                        {
                                            // The first answer with a non-blank FormatString
                                            // decides the display, and later answers are ignored.
                                            bool isFormatted = false;
                                            foreach (var item in q.Answers)
                                            {
                                                if (!string.IsNullOrWhiteSpace(item.AnswerModel.FormatString))
                                                {
                                                    answer = System.Net.WebUtility.HtmlEncode(item.OutputValue(true).ToString());
                                                    isFormatted = true;
                                                    break;
                                                }
                                            }

                                            if (!isFormatted)
                                            {
                                                if (userPromptQuestion.UserPromptQuestionModel.ValidationType == ValidationType.DateType)
                                                {
                                                    // TryParse uses the current culture and leaves
                                                    // MinValue on failure, which is how failure is
                                                    // detected here. Text that parses is shown in the
                                                    // culture's short date pattern, and text that does
                                                    // not is shown as entered.
                                                    DateTime dtmDate = DateTime.MinValue;
                                                    DateTime.TryParse(q.Value.ToString(), out dtmDate);
                                                    if (dtmDate != DateTime.MinValue)
                                                    {
                                                        answer = System.Net.WebUtility.HtmlEncode(dtmDate.ToString("d"));
                                                    }
                                                    else
                                                    {
                                                        answer = System.Net.WebUtility.HtmlEncode(q.Value.ToString());
                                                    }
                                                }
                                                else
                                                {
                                                    answer = System.Net.WebUtility.HtmlEncode(q.Value.ToString());
                                                }
                                            }
                                        }
                                    }
                                    break;

                                // Rich text is sanitized rather than encoded so that permitted
                                // markup is kept in the summary.
                                case QuestionType.QuestionTypeEnum.RichText:
                                    if (!string.IsNullOrWhiteSpace(q.Value?.ToString()))
                                    {
                                        answer = HtmlParsing.Sanitize(q.Value.ToString());
                                    }
                                    break;

                                // Any other question type shows its Value as HTML-encoded text
                                // when it is not blank.
                                default:
                                    if (!string.IsNullOrWhiteSpace(q.Value?.ToString()))
                                    {
                                        answer = System.Net.WebUtility.HtmlEncode(q.Value.ToString());
                                    }
                                    break;
                            }
                        }
                        catch { }

                        var t = string.Empty;

                        // Inside repeating-section columns, a left-positioned question loses its
                        // label and only the value is shown. Other text positions keep the label.
                        if (isRepeat)
                        {
                            if (q.QuestionModel.TextPosition == TextPosition.Left)
                            {
                                viewTitle = string.Empty;
                            }

                            // The label is encoded here exactly once. The answer is inserted as is
                            // because each branch above has already encoded, sanitized or built it
                            // from templates.
                            t = summaryTemplate.RepeatingSectionQuestionValue.Replace("{{questionlabel}}", WebUtility.HtmlEncode(viewTitle)).Replace("{{questionvalue}}", answer);
                        }
                        else
                        {
                            t = summaryTemplate.Question.Replace("{{questionlabel}}", WebUtility.HtmlEncode(viewTitle)).Replace("{{questionvalue}}", answer);
                        }

                        // The comment placeholders are filled last. Both become empty strings when
                        // comments are off or the question has none.
                        sRetVal += t.Replace("{{questioncommentslink}}", commentsLinkHtml).Replace("{{questioncomments}}", commentsHtml);
                    }
                } //If Question
                else if (layoutNode is IContainer) //Section
                {
                    // repeat marks a section that has been fully handled as a repeating section
                    // (or as its no-headings fallback), so the generic recursion at the end of
                    // this branch must not summarize it again.
                    bool repeat = false;
                    if (layoutNode is Section)
                    {
                        var datasourceSection = (Section)layoutNode;

                        // A visible repeated section is rendered as rows and columns. A hidden one
                        // falls through to the plain recursion, where each question is filtered on
                        // its own.
                        if (datasourceSection.SectionModel.IsRepeated && datasourceSection.IsVisible)
                        {
                            repeat = true;

                            var columnLabels = string.Empty;
                            var repeatRows = string.Empty;

                            // Column labels come only from visible headings and are HTML-encoded.
                            if (datasourceSection.HasColumnHeadings)
                            {
                                foreach (var colHeading in datasourceSection.ColumnHeadings)
                                {
                                    if (colHeading.IsVisible)
                                    {
                                        columnLabels += summaryTemplate.RepeatingSectionColumnLabel.Replace("{{columnlabel}}", WebUtility.HtmlEncode(colHeading.ColumnModel.Title));
                                    }
                                }

                                // For each repeat row, the section's children are scanned for
                                // visible Column nodes whose LayoutRepeatParent is that row. The
                                // cost is rows times children.
                                foreach (var repeatRow in datasourceSection.Rows)
                                {
                                    string rowAnswers = "";

                                    foreach (var childNode in datasourceSection.Children)
                                    {
                                        if (childNode is Column && childNode.IsVisible &&
                                            childNode.LayoutRepeatParent == repeatRow)
                                        {
                                            var col = (Column)childNode;
                                            // Column contents are summarized with isRepeat true,
                                            // so nested questions use the repeat value template.
                                            string colAnswers = SummarizeLayoutChildren(col.Children, summaryTemplate, true);

                                            // Empty columns are dropped, and a row with no
                                            // non-empty column is dropped as well.
                                            if (colAnswers != string.Empty)
                                            {
                                                rowAnswers += summaryTemplate.RepeatingSectionColumn.Replace("{{columncontent}}", colAnswers);
                                            }
                                        }
                                    }

                                    if (rowAnswers != "")
                                    {
                                        repeatRows += summaryTemplate.RepeatingSectionRow.Replace("{{rowcontent}}", rowAnswers);
                                    }

                                }
                                // When no row produced content, the whole section is omitted,
                                // column labels included.
                                if (!string.IsNullOrEmpty(repeatRows))
                                {
                                    // A null section title becomes an empty heading instead of
                                    // failing inside HtmlEncode.
                                    string repeatingSection = summaryTemplate.RepeatingSection.Replace("{{sectionname}}", WebUtility.HtmlEncode(datasourceSection.SectionModel.Title ?? ""));
                                    repeatingSection = repeatingSection.Replace("{{columnlabels}}", columnLabels);
                                    repeatingSection = repeatingSection.Replace("{{sectionrows}}", repeatRows);

                                    sRetVal += repeatingSection;
                                }
                            }
                            else
                            {
                                // A repeated section without column headings is summarized like an
                                // ordinary container. repeat is already true, so the block below
                                // does not add its children a second time.
                                sRetVal += SummarizeLayoutChildren(((IContainer)layoutNode).Children, summaryTemplate,
                                       isRepeat);
                            }
                        }
                    }

                    // Covers IContainer nodes that are not sections, non-repeated sections and
                    // hidden repeated sections. isRepeat is passed through, so containers nested
                    // inside a repeat column keep the repeat layout.
                    if (!repeat)
                    {
                        sRetVal += SummarizeLayoutChildren(((IContainer)layoutNode).Children, summaryTemplate,
                                   isRepeat);
                    }
                }
            }
            return sRetVal;
        }

        /// <summary>
        /// Returns localized selection text. NoneSelected is used when no selection is made.
        /// Otherwise NumberSelected is formatted with the number of selected indices, or with the
        /// total row count when a selection is reported but the index list is empty. For example,
        /// three selected indices format with 3.
        /// </summary>
        private static string GetDatasourceDisplayText(DatasourceQuestion datasourcequestion)
        {
            try
            {
                // The result of OutputValues is discarded and any exception from it is ignored.
                // The call is made before the selection checks below read IsSelectionMade and
                // SelectedIndices.
                datasourcequestion.OutputValues(((Cybevex.QAWizard.Design.DatasourceQuestion)datasourcequestion.QuestionModel).DisplayField, false);
            }
            catch
            {
            }

            if (!datasourcequestion.IsSelectionMade)
            { return Strings.NoneSelected; }

            if (datasourcequestion.SelectedIndices.Count == 0)
            {
                return string.Format(Strings.NumberSelected, datasourcequestion.RowCount());
            }
            else
            {
                return string.Format(Strings.NumberSelected, datasourcequestion.SelectedIndices.Count);
            }
        }

        /// <summary>
        /// Holds one summary type's HTML fragments, with static localized text already substituted.
        /// Data-dependent placeholders are left for the summarizer to fill.
        /// </summary>
        private class SummaryTemplate
        {
            public string Body { get; set; }
            public string Page { get; set; }
            public string PageCollapsible { get; set; }
            public string PageLink { get; set; }
            public string Question { get; set; }
            public string MultiChoice { get; set; }
            public string MultiChoiceSelected { get; set; }
            public string MultiChoiceUnselected { get; set; }
            public string DatabaseRow { get; set; }
            public string QuestionNoAnswer { get; set; }
            public string ImageQuestion { get; set; }
            public string RepeatingSection { get; set; }
            public string RepeatingSectionColumnLabel { get; set; }
            public string RepeatingSectionRow { get; set; }
            public string RepeatingSectionColumn { get; set; }
            public string RepeatingSectionQuestionValue { get; set; }
            public string QuestionComments { get; set; }
            public string QuestionCommentsLink { get; set; }
            public string QuestionComment { get; set; }
            public SummaryType Type { get; set; }

            /// <summary>
            /// Each resource name is the family prefix plus a suffix. For example, Print with
            /// "Page.html" reads "PrintSummaryPage.html", and Screen reads "HtmlSummaryPage.html".
            /// </summary>
            public SummaryTemplate(SummaryType summaryType = SummaryType.Screen)
            {
                Type = summaryType;

                string templateName;
                if (summaryType == SummaryType.Print)
                {
                    templateName = "PrintSummary";
                }
                else
                {
                    templateName = "HtmlSummary";
                }

                // Fixed labels such as user, generated, change, no answer and comments are
                // substituted once here from the localized Strings resources. Callers therefore
                // only replace data placeholders.
                Body = GetHtmlResource(templateName + "Body.html").
                    Replace("{{usertext}}", Strings.User).
                    Replace("{{generatedtext}}", Strings.Generated);
                Page = GetHtmlResource(templateName + "Page.html");
                PageLink = GetHtmlResource(templateName + "PageLink.html").Replace("{{changetext}}", Strings.Change);
                Question = GetHtmlResource(templateName + "Question.html");
                MultiChoice = GetHtmlResource(templateName + "Question-MultiChoice.html");
                MultiChoiceSelected = GetHtmlResource(templateName + "Question-MultiChoiceSelected.html");
                MultiChoiceUnselected = GetHtmlResource(templateName + "Question-MultiChoiceUnselected.html");
                DatabaseRow = GetHtmlResource(templateName + "Question-DatabaseRow.html");
                PageCollapsible = GetHtmlResource(templateName + "PageCollapsible.html");
                QuestionNoAnswer = GetHtmlResource(templateName + "Question-NoAnswer.html").Replace("{{noanswertext}}", Strings.NoAnswer);
                ImageQuestion = GetHtmlResource(templateName + "Question-Image.html");
                RepeatingSection = GetHtmlResource(templateName + "RepeatingSection.html");
                RepeatingSectionColumnLabel = GetHtmlResource(templateName + "RepeatingSection-ColumnLabel.html");
                RepeatingSectionRow = GetHtmlResource(templateName + "RepeatingSection-Row.html");
                RepeatingSectionColumn = GetHtmlResource(templateName + "RepeatingSection-Column.html");
                RepeatingSectionQuestionValue = GetHtmlResource(templateName + "RepeatingSection-QuestionValue.html");
                QuestionComments = GetHtmlResource(templateName + "Question-Comments.html").Replace("{{commentstext}}", Strings.Comments);
                QuestionCommentsLink = GetHtmlResource(templateName + "Question-CommentsLink.html").Replace("{{commentstext}}", Strings.Comments);
                QuestionComment = GetHtmlResource(templateName + "Question-Comment.html");

            }

            /// <summary>
            /// Reads the whole embedded resource as text. If no resource has that name,
            /// GetManifestResourceStream returns null and the StreamReader constructor throws
            /// ArgumentNullException, which would stop the template from being built.
            /// </summary>
            private string GetHtmlResource(string resourceFilename)
            {
                // The full manifest name is the namespace prefix plus the template file name, for
                // example Cybevex.QAWizard.Summary.Templates.HtmlSummaryPage.html.
                resourceFilename = "Cybevex.QAWizard.Summary.Templates." + resourceFilename;
                using (var stream = typeof(FormSummarizer).GetTypeInfo().Assembly.GetManifestResourceStream(resourceFilename))
                {
                    using (var sr = new StreamReader(stream))
                    {
                        return sr.ReadToEnd();

                    }
                }
            }
        }

        /// <summary>
        /// Get the existing content item image
        /// </summary>
        /// <param name="contentquestion">The content item question</param>
        /// <param name="contentItem">The fetched content item</param>
        /// <returns>The image binary</returns>
        private byte[] GetContentItemImageBytes(ContentLibraryQuestion contentquestion, out Cybevex.Model.ContentItem contentItem)
        {
            // Returns null unless the item exists and belongs to the session's business unit.
            // contentItem is still set to whatever the lookup returned, so callers must rely on
            // the returned bytes rather than on contentItem.
            byte[] returnData = null;
            // The prompt's own content item guid takes priority. Guid.Empty means none was chosen,
            // and the question model's ExistingContentItemGuid is used instead.
            Guid contentItemGuid = contentquestion.ContentItemGuid;

            if (contentItemGuid == Guid.Empty)
            {
                contentItemGuid = ((Cybevex.QAWizard.Design.ContentLibraryQuestion)contentquestion.QuestionModel).ExistingContentItemGuid;
            }

            // Get Last Modifed Date
            DateTime lastModifiedDate = contentquestion.WizardFragment.WizardSession.WizardModel.PublishedBy;

            // The wizard model's PublishedBy value is passed to GetContentItemBinary as the
            // last-modified date for the binary request.
            contentItem = ServiceLocator.Current.GetInstance<IDataService>().GetContentItem(contentItemGuid);
            if (contentItem != null && contentItem.BusinessUnitGuid == m_WizardSession.BusinessUnitGuid)
            {
                returnData = ServiceLocator.Current.GetInstance<IDataService>().GetContentItemBinary(contentItemGuid,
                    m_WizardSession.BusinessUnitGuid, lastModifiedDate);
            }

            return returnData;
        }

        /// <summary>
        /// Create the image fragment
        /// </summary>
        /// <param name="imageQuestion">The image question</param>
        /// <param name="summaryTemplate">The summary template to use</param>
        /// <param name="defaultAnswer">The default answer</param>
        /// <param name="imageName">The image filename</param>
        /// <param name="imageBinary">The image binary</param>
        /// <returns>The image summary answer</returns>
        private string SummarizeImageFragment(Question imageQuestion, SummaryTemplate summaryTemplate, string defaultAnswer, string imageName, byte[] imageBinary)
        {
            // A null or zero-length byte array becomes an empty base64 string. The string overload
            // then returns defaultAnswer unchanged.
            string base64String = string.Empty;
            if (imageBinary != null)
            {
                if (imageBinary.Length > 0)
                {
                    base64String = Convert.ToBase64String(imageBinary);
                }
            }

            return SummarizeImageFragment(imageQuestion, summaryTemplate, defaultAnswer, imageName, base64String);
        }

        /// <summary>
        /// Returns defaultAnswer when there is no image data. Otherwise it finds the image settings
        /// and a maximum box, reads the real size, derives a target size that keeps the aspect
        /// ratio, converts it back to pixels and fills the ImageQuestion template.
        /// </summary>
        private string SummarizeImageFragment(Question imageQuestion, SummaryTemplate summaryTemplate, string defaultAnswer, string imageName, string imageBase64)
        {
            var returnValue = defaultAnswer;

            if (!string.IsNullOrEmpty(imageBase64))
            {
                double imageHeight = 0;
                double imageWidth = 0;
                Cybevex.QAWizard.Design.ImageSettings imageSettings = null;
                var imageans = imageQuestion as InkQuestion;
                // Ink questions use the first answer with ImageSettings and fall back to the ink
                // model's own settings. Content library questions look only at their answers, so
                // they may end with no settings at all.
                if (imageans is InkQuestion)
                {
                    bool isAnswerDefined = false;
                    foreach (var ans in imageans.Answers)
                    {
                        if (ans.AnswerModel.ImageSettings != null)
                        {
                            imageSettings = ans.AnswerModel.ImageSettings;
                            isAnswerDefined = true;
                            break;
                        }

                    }
                    if (!isAnswerDefined)
                    {
                        imageSettings = ((InkQuestion)imageans).InkQuestionModel.ImageSettings;
                    }
                }
                else
                {
                    var contentPromptQuestion = imageQuestion as ContentLibraryQuestion;
                    if (contentPromptQuestion is ContentLibraryQuestion)
                    {
                        foreach (var ans in contentPromptQuestion.Answers)
                        {
                            if (ans.AnswerModel.ImageSettings != null)
                            {
                                imageSettings = ans.AnswerModel.ImageSettings;
                                break;
                            }
                        }
                    }
                }

                //Override webstyle.
                double webStyleHeight = double.Parse(OVERRIDE_HEIGHT);
                double webStyleWidth = double.Parse(OVERRIDE_WIDTH);

                if (imageSettings != null)
                {
                    // If either maximum is positive, both are taken from the settings, so the
                    // other may be zero. For example, MaxHeight 0 with MaxWidth 300 gives a 0 by
                    // 300 box, which later means the height is unbounded.
                    if (imageSettings.MaxHeight > 0 || imageSettings.MaxWidth > 0)
                    {
                        webStyleHeight = imageSettings.MaxHeight;
                        webStyleWidth = imageSettings.MaxWidth;
                    }
                }

                // The data service returns the width as Item1 and the height as Item2, in pixels.
                // They are converted into the settings' unit so the comparisons against the box
                // use one unit.
                var imageSize = ServiceLocator.Current.GetInstance<IDataService>().GetImageSize(imageBase64);
                decimal actualWidth = imageSize.Item1;
                decimal actualHeight = imageSize.Item2;

                if (imageSettings != null)
                {
                    if (imageSettings.UnitOfMeasure != UnitsOfMeasure.Pixels)
                    {
                        actualWidth = (decimal)MeasureConversionHelper.Convert((double)actualWidth, UnitsOfMeasure.Pixels, imageSettings.UnitOfMeasure);
                        actualHeight = (decimal)MeasureConversionHelper.Convert((double)actualHeight, UnitsOfMeasure.Pixels, imageSettings.UnitOfMeasure);
                    }
                }

                // As these branches stand, each positive box dimension becomes the target in that
                // direction on every StretchToFit path. A non-positive dimension leaves that
                // direction at 0 so it can be derived from the aspect ratio.
                if (webStyleHeight > 0)
                {
                    if (imageSettings != null && imageSettings.StretchToFit && actualHeight < (decimal)webStyleHeight) //Only stretch if smaller to keep quality
                    {
                        if (webStyleWidth > 0)
                        {
                            if (actualWidth < (decimal)webStyleWidth)
                            {
                                imageHeight = webStyleHeight;
                                imageWidth = webStyleWidth;
                            }
                            else
                            {
                                imageHeight = webStyleHeight;
                            }
                        }
                        else
                        {
                            imageHeight = webStyleHeight;
                        }
                    }
                    else
                    {
                        imageHeight = webStyleHeight;

                        if (webStyleWidth < 0.001)
                        {
                            imageWidth = 0; //Size as width is unbounded
                        }
                    }
                }

                // With a width-only box, StretchToFit and a narrower image, the width is set to
                // the box. Otherwise the width is set to the box and the height cleared when the
                // box has no height.
                if (webStyleWidth > 0)
                {
                    if (imageSettings != null && imageSettings.StretchToFit && actualWidth < (decimal)webStyleWidth)
                    {
                        if (webStyleHeight < 0.001)
                        {
                            imageWidth = webStyleWidth;
                        }
                    }
                    else
                    {
                        imageWidth = webStyleWidth;

                        if (webStyleHeight < 0.001)
                        {
                            imageHeight = 0; //Size as height is unbounded
                        }
                    }
                }


                // With both targets set, the image is scaled to fit inside the box. For example,
                // 500×300 in 250×150 gives ratio 0.5 and 250×150, and 100×400 hits the height so
                // ratio 0.375 gives 37.5×150. With one target, the other follows from the aspect
                // ratio.
                if (imageHeight > 0 || imageWidth > 0)
                {
                    if (imageHeight > 0 && imageWidth > 0)
                    {
                        decimal ratio = (decimal)imageWidth / actualWidth;
                        if (actualHeight * ratio > (decimal)imageHeight)
                        {
                            ratio = (decimal)imageHeight / actualHeight;
                            imageWidth = (double)(ratio * actualWidth);
                        }
                        else
                        {
                            imageHeight = (double)(ratio * actualHeight);
                        }
                    }
                    else if (imageHeight > 0)
                    {
                        imageWidth = (double)(((decimal)imageHeight / actualHeight) * actualWidth);
                    }
                    else
                    {
                        imageHeight = (double)(((decimal)imageWidth / actualWidth) * actualHeight);
                    }
                }

                // Target sizes worked out in inches or other units are converted back to pixels.
                // Zero dimensions are skipped so they stay empty.
                if (imageSettings != null)
                {
                    if (imageSettings.UnitOfMeasure != UnitsOfMeasure.Pixels)
                    {
                        if (imageWidth > 0)
                        {
                            imageWidth = MeasureConversionHelper.Convert(imageWidth, imageSettings.UnitOfMeasure, UnitsOfMeasure.Pixels);
                        }
                        if (imageHeight > 0)
                        {
                            imageHeight = MeasureConversionHelper.Convert(imageHeight, imageSettings.UnitOfMeasure, UnitsOfMeasure.Pixels);
                        }
                    }
                }

                // Convert.ToInt32 rounds halves to even, so 37.5 becomes 38. A dimension that is
                // zero leaves its template attribute empty.
                var width = string.Empty;
                var height = string.Empty;
                if (imageWidth > 0)
                {
                    width = Convert.ToInt32(imageWidth).ToString();
                }

                if (imageHeight > 0)
                {
                    height = Convert.ToInt32(imageHeight).ToString();
                }

                returnValue = summaryTemplate.ImageQuestion;
                // The image name is encoded but the base64 data is inserted as is. The file type
                // is the fixed string "png" whatever the source format.
                returnValue = returnValue.Replace("{{imagename}}", System.Net.WebUtility.HtmlEncode(imageName)).Replace("{{imagefiletype}}", "png").Replace("{{imagebase64}}",
                    imageBase64).Replace("{{width}}", width).Replace("{{height}}", height);
            }

            return returnValue;
        }
    }
}
