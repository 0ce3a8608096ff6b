/*
 * Turns a Wizard project model into the XML document of a project template file, in a single
 * method that walks the model from the top down. Header settings come first. Then come every page
 * with its questions and each question's answers, then metadata, completion texts, actions,
 * fragment inputs and outputs, workflow, protected fields and document descriptions, each a child
 * of one root element. Helper methods of the partial class are handed the element being built,
 * such as a page, question, answer or the root, together with the part of the model to write, and
 * they share one flag for whether the project has more than one document. Translations are
 * attached only after the whole tree exists, because each one is placed by searching that tree for
 * its target element. Nothing is written to disk here: the caller receives the finished XDocument
 * or the exception.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using Cybevex.Model;
using ValidationType = Cybevex.Model.ValidationType;
using Cybevex.QAWizard.Design.Resources;
using Cybevex.Upgrade.Packaging;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Class to load and save projects and Project Templates 
    /// </summary>
    public partial class WizardController
    {
        /// <summary>
        /// Builds the template-file XML for a project. Most values are written only when they
        /// differ from a default, so a loader must apply the same defaults for any missing
        /// attribute or element. Any exception reaches the caller.
        /// </summary>
        private XDocument SerializeProject(Wizard source)
        {
            // These builders are declared once and reassigned as the walk goes on. templateInfo
            // holds whichever top-level section is being filled, page, question and answer hold
            // the current item of their loops, and bookmarkData is reused for Rules, Filters and
            // the translation target. Each built section, page, question, answer, Rules or Filters
            // element is added to its parent before its variable is reassigned, so reuse does not
            // disturb anything already placed in the tree.
            XElement templateData = null;
            XElement templateInfo = null;
            XElement page = null;
            XElement question = null;
            XElement answer = null;
            XElement bookmarkData = null;
            // Set again to false for each page before the scan of its children, so this starting
            // value never reaches the output.
            bool hasLayout = false;

            // Created before the try block so it can be returned after it. It has no root element
            // until every section is built, and CreateXtfLayoutContainer receives it while it is
            // still in that empty state.
            XDocument xtfDoc = new XDocument();
            try
            {
                // Computed once and passed to every placeholder, fragment and layout helper. Each
                // of them receives the same flag, whether the placeholder belongs to a document or
                // an answer.
                bool multipleDocuments = source.Documents.Count > 1;

                // Sections are added to this root in the order they are finished: HeaderInfo,
                // WizardInfo, MetadataInfo when present, CompletionInfo, the actions,
                // AvailableInputs and AvailableOutputs when present, Workflow when present, then
                // ProtectedFields and BinaryInfo. Translation lookups later search below this
                // element.
                templateData = new XElement("Cybevex_TemplateFile");
                // The format version string written to every file, whatever the project's
                // compatibility level.
                templateData.Add(new XAttribute("version", "2.4.3"));

                #region header info
                templateInfo = new XElement("HeaderInfo");
                // Written as element text, not as an attribute, using Guid.ToString(), the
                // hyphenated 36-character form.
                templateInfo.Add(new XElement("TemplateGuid", source.ProjectGuid.ToString()));
                templateInfo.Add(new XElement("Name", source.Name));
                // TypeId and Compatibility are stored as integer enum values, so renumbering
                // either enum changes what existing files mean, while renaming a member does not.
                // TypeId also decides, near the end, whether the available inputs and outputs are
                // written.
                templateInfo.Add(new XElement("TemplateTypeId", (int)source.TypeId));
                // Version2001 is the compatibility default, so the element is left out for it.
                if (source.Compatibility != CompatibilityLevel.Version2001)
                {
                    templateInfo.Add(new XElement("Compatibility", (int)source.Compatibility));
                }
                // ContentBookmark is always present, as an empty string when no content
                // placeholder is set. Its type is written only for non-Normal placeholders.
                if (source.ContentPlaceholder == null)
                {
                    // The element is written even for a missing placeholder, so a reader finds
                    // ContentBookmark in every file this method produces and can treat an empty
                    // value as no placeholder.
                    templateInfo.Add(new XElement("ContentBookmark", string.Empty));
                }
                else
                {
                    templateInfo.Add(new XElement("ContentBookmark", source.ContentPlaceholder.Name));
                    // The comparison is against PlaceholderType.Bookmark: a Bookmark placeholder
                    // writes only its name, and any other placeholder type also writes
                    // ContentBookmarkType as its integer value.
                    if (source.ContentPlaceholder.Type != PlaceholderType.Bookmark)
                    {
                        templateInfo.Add(new XElement("ContentBookmarkType", (int)source.ContentPlaceholder.Type));
                    }
                }
                // Always written, as the text of a bool ("True" or "False").
                templateInfo.Add(new XElement("LayoutQuestionsFirst", Convert.ToString(source.LayoutQuestionsFirst)));
                // Both default file names are left out when they are null and when they are empty,
                // so the saved file cannot tell those two cases apart.
                if (!string.IsNullOrEmpty(source.DefaultAnswerFileName))
                {
                    templateInfo.Add(new XElement("DefaultAnswerFileName", source.DefaultAnswerFileName));
                }
                if (!string.IsNullOrEmpty(source.DefaultInProgressFileName))
                {
                    templateInfo.Add(new XElement("DefaultInProgressFileName", source.DefaultInProgressFileName));
                }

                // The anonymous-save settings below are each left out at their default: None,
                // Guid.Empty, or a null or empty string.
                if (source.TemporaryUserSaveSettings.AccessCodeGeneration != AccessCodeGeneration.None)
                {
                    templateInfo.Add(new XElement("AnonSaveAccessGen", (int)source.TemporaryUserSaveSettings.AccessCodeGeneration));
                }

                if (source.TemporaryUserSaveSettings.AccessCodeGenerationQuestion != Guid.Empty)
                {
                    // The Guid is passed as an object, and the element turns it into text with
                    // Guid.ToString(), giving the same hyphenated form as the explicit ToString
                    // calls elsewhere. The answer Guid below is handled the same way and is
                    // independent: either can appear without the other.
                    templateInfo.Add(new XElement("AnonSaveAccessGenQ", source.TemporaryUserSaveSettings.AccessCodeGenerationQuestion));
                }

                if (source.TemporaryUserSaveSettings.AccessCodeGenerationAnswer != Guid.Empty)
                {
                    templateInfo.Add(new XElement("AnonSaveAccessGenA", source.TemporaryUserSaveSettings.AccessCodeGenerationAnswer));
                }

                if (!string.IsNullOrEmpty(source.TemporaryUserSaveSettings.HelpText))
                {
                    templateInfo.Add(new XElement("AnonSaveHelpText", source.TemporaryUserSaveSettings.HelpText));
                }

                if (!string.IsNullOrEmpty(source.TemporaryUserSaveSettings.EmailTo))
                {
                    templateInfo.Add(new XElement("AnonSaveEmailTo", source.TemporaryUserSaveSettings.EmailTo));
                }

                if (!string.IsNullOrEmpty(source.TemporaryUserSaveSettings.EmailSubject))
                {
                    templateInfo.Add(new XElement("AnonSaveEmailSubject", source.TemporaryUserSaveSettings.EmailSubject));
                }

                if (!string.IsNullOrEmpty(source.TemporaryUserSaveSettings.EmailBody))
                {
                    templateInfo.Add(new XElement("AnonSaveEmailBody", source.TemporaryUserSaveSettings.EmailBody));
                }

                if (!string.IsNullOrEmpty(source.TemporaryUserSaveSettings.ResumeText))
                {
                    templateInfo.Add(new XElement("AnonSaveResumeText", source.TemporaryUserSaveSettings.ResumeText));
                }

                if (!string.IsNullOrEmpty(source.TemporaryUserSaveSettings.ReassignText))
                {
                    // The last two element names drop the Save part used by the other
                    // anonymous-save elements (AnonReassignText and AnonRecipientNameText), and a
                    // reader must look them up under exactly these names.
                    templateInfo.Add(new XElement("AnonReassignText", source.TemporaryUserSaveSettings.ReassignText));
                }

                if (!string.IsNullOrEmpty(source.TemporaryUserSaveSettings.RecipientName))
                {
                    templateInfo.Add(new XElement("AnonRecipientNameText", source.TemporaryUserSaveSettings.RecipientName));
                }

                // HeaderInfo is added unconditionally, even when only the required values were
                // written, which is why the HeaderInfo translation lookup further down can rely on
                // finding it.
                templateData.Add(templateInfo);
                #endregion

                #region wizard info
                templateInfo = new XElement("WizardInfo");
                // Pages are written in the order of source.Pages and each page's questions in the
                // order of its Questions list. Nothing is sorted, so the file keeps the model's
                // order.
                foreach (var pg in source.Pages)
                {
                    // Pages are written as "BookmarkGroup" elements. The translation lookup later
                    // depends on that element name and on the Guid attribute.
                    page = new XElement("BookmarkGroup");
                    // Both the numeric ID and the Guid are written. Translations for pages are
                    // matched on the Guid attribute only, never on ID.
                    page.Add(new XAttribute("ID", pg.ID.ToString()));
                    page.Add(new XAttribute("Guid", pg.PageGuid.ToString()));
                    // Name is written even when empty. It must not be null, because XAttribute
                    // rejects a null value with ArgumentNullException, which would end the whole
                    // save.
                    page.Add(new XAttribute("Name", pg.Name));
                    if (!string.IsNullOrEmpty(pg.CssStyle))
                    {
                        page.Add(new XAttribute("CssClass", pg.CssStyle));
                    }

                    // Fragment pages also carry the referenced project's Guid and their input,
                    // document and output mappings, before any questions are written.
                    if (pg is FragmentPage)
                    {
                        // The casts are guarded by the is test just above. The three helpers are
                        // called in this fixed order, with the page element, before the question
                        // loop starts.
                        page.Add(new XAttribute("ProjectGuid", ((FragmentPage)pg).ProjectGuid.ToString()));
                        AddFragmentInputsNode(page, ((FragmentPage)pg).Inputs);
                        // multipleDocuments is true only for two or more documents. A project with
                        // zero or one document passes false here, to the outputs node, to every
                        // placeholder node and to the layout container.
                        AddFragmentDocumentsNode(page, ((FragmentPage)pg).Documents, multipleDocuments);
                        AddFragmentOutputsNode(page, ((FragmentPage)pg).Outputs, multipleDocuments);
                    }

                    foreach (Question q in pg.Questions)
                    {
                        // An image content-library question with the Hidden display type is
                        // treated as hidden auto logic. For these, HelpText, Mandatory, the
                        // mandatory conditions and SaveToAnswerFile are all left out, whatever
                        // their values in the model.
                        bool isHiddenAutoLogic = false;
                        // The flag needs all three tests at once: the question is a
                        // ContentLibraryQuestion, its ContentTypeRestriction is Image, and its
                        // DisplayType is ExistingContentItem. The && stops before the cast for any
                        // other question type. Example: an Image-restricted question shown as a
                        // TextBox gives false and keeps its HelpText and Mandatory attributes.
                        isHiddenAutoLogic = q is ContentLibraryQuestion && ((ContentLibraryQuestion)q).ContentTypeRestriction == ContentType.Image && q.DisplayType == QuestionDisplayType.ExistingContentItem;

                        question = new XElement("Question");
                        // ID, Guid, Text and TypeId are written for every question. TypeId is the
                        // integer of QuestionTypeID, the same value the later branches test before
                        // casting to a subtype.
                        question.Add(new XAttribute("ID", q.ID.ToString()));
                        question.Add(new XAttribute("Guid", q.QuestionGuid.ToString()));
                        question.Add(new XAttribute("Text", q.Text));
                        question.Add(new XAttribute("TypeId", ((int)q.QuestionTypeID).ToString()));

                        if (!string.IsNullOrEmpty(q.HelpText) && !isHiddenAutoLogic)
                        {
                            question.Add(new XAttribute("HelpText", q.HelpText));
                        }

                        if (q.AllowComments)
                        {
                            // A bool passed straight to XAttribute is written in lower case, so
                            // this attribute reads "true", unlike the attributes below that write
                            // the literal text "True".
                            question.Add(new XAttribute("AllowComments", q.AllowComments));
                        }

                        // DisplayType is written for every question, even at its default value, as
                        // an integer.
                        question.Add(new XAttribute("DisplayType", ((int)q.DisplayType).ToString()));

                        // MultipleSelection is the default selection type and is left out.
                        if (q.SelectionType != SelectionType.Single)
                        {
                            // The comparison is against SelectionType.Single, so a Single question
                            // has no SelectionType attribute and any other selection type writes
                            // its integer value.
                            question.Add(new XAttribute("SelectionType", ((int)q.SelectionType).ToString()));
                        }

                        // Visibility is always written, as "True" or "False".
                        question.Add(new XAttribute("Visibility", q.Visibility.ToString()));
                        // MandatoryType.No is left out and any other value is written as its
                        // integer. Hidden auto logic drops even Conditional here, and the same
                        // flag later skips MandatoryConditions, so the attribute and its
                        // conditions are dropped together.
                        if (q.Mandatory != MandatoryType.No && !isHiddenAutoLogic)
                        {
                            question.Add(new XAttribute("Mandatory", ((int)q.Mandatory).ToString()));
                        }
                        if (q.RepeatParent != Guid.Empty)
                        {
                            // Written only for questions inside a repeat, as the hyphenated Guid
                            // of the parent.
                            question.Add(new XAttribute("RepeatParentGuid", q.RepeatParent.ToString()));
                        }
                        if (!string.IsNullOrEmpty(q.Watermark))
                        {
                            question.Add(new XAttribute("Watermark", q.Watermark));
                        }

                        // Every setting in this block is left out at its own default: Guid.Empty,
                        // a null or empty string, zero, None or false, depending on the setting.
                        if (q is DatasourceQuestion)
                        {
                            if (((DatasourceQuestion)q).DataSourceGuid != Guid.Empty)
                            {
                                question.Add(new XAttribute("DataServiceGuid", ((DatasourceQuestion)q).DataSourceGuid.ToString()));
                            }
                            if (((DatasourceQuestion)q).DataObjectGuid != Guid.Empty)
                            {
                                question.Add(new XAttribute("DataObjectGuid", ((DatasourceQuestion)q).DataObjectGuid.ToString()));
                            }
                            if (!string.IsNullOrEmpty(((DatasourceQuestion)q).DisplayField))
                            {
                                question.Add(new XAttribute("DisplayField", ((DatasourceQuestion)q).DisplayField));
                            }
                            // AnswerDisplayField only takes effect when DisplayField is the
                            // literal "[Answer]". In any other case it is dropped even when set.
                            if (!string.IsNullOrEmpty(((DatasourceQuestion)q).AnswerDisplayField) && ((DatasourceQuestion)q).DisplayField == "[Answer]")
                            {
                                question.Add(new XAttribute("AnswerDisplayField", ((DatasourceQuestion)q).AnswerDisplayField));
                            }
                            if (!string.IsNullOrEmpty(((DatasourceQuestion)q).ValueField))
                            {
                                question.Add(new XAttribute("ValueField", ((DatasourceQuestion)q).ValueField));
                            }
                            if (!string.IsNullOrEmpty(((DatasourceQuestion)q).GroupingField))
                            {
                                question.Add(new XAttribute("GroupingField", ((DatasourceQuestion)q).GroupingField));
                            }
                            if (((DatasourceQuestion)q).IsDocumentRepeatSource)
                            {
                                // The repeat-source flag is written as "1", not "True". The
                                // page-level flag below uses the same form.
                                question.Add(new XAttribute("RepeatSource", "1"));
                            }
                            if (((DatasourceQuestion)q).RepeatPlaceholders.Count > 0)
                            {
                                // The placeholders are added as child elements before more
                                // attributes follow. XElement keeps attributes apart from child
                                // nodes, so attributes added after children still land in the
                                // start tag.
                                CreateRepeatPlaceholders(question, ((DatasourceQuestion)q).RepeatPlaceholders);
                            }
                            if (((DatasourceQuestion)q).TextBoxWidth > 0)
                            {
                                // Zero or negative widths are left out. UserPromptQuestion and
                                // NumericQuestion write their widths under the same Width
                                // attribute name.
                                question.Add(new XAttribute("Width", ((DatasourceQuestion)q).TextBoxWidth.ToString()));
                            }
                            if (((DatasourceQuestion)q).DataSourceHierarchyGuid != Guid.Empty)
                            {
                                question.Add(new XAttribute("DataSourceHierarchyGuid", ((DatasourceQuestion)q).DataSourceHierarchyGuid.ToString()));
                            }

                            if (!string.IsNullOrEmpty(((DatasourceQuestion)q).DataSourceRepeatXPath))
                            {
                                question.Add(new XAttribute("DataSourceRepeatXPath", ((DatasourceQuestion)q).DataSourceRepeatXPath));
                            }

                            if (((DatasourceQuestion)q).DefaultType != DefaultValueType.None)
                            {
                                // The default type is stored as its integer value, and None is
                                // left out.
                                question.Add(new XAttribute("DefaultType", ((int)((DatasourceQuestion)q).DefaultType).ToString()));
                            }

                            // 20 results per page is the default. Zero or negative values are also
                            // left out, so a loader falls back to 20 for them.
                            if (((DatasourceQuestion)q).ResultsPerPage > 0 && ((DatasourceQuestion)q).ResultsPerPage != 20)
                            {
                                question.Add(new XAttribute("ResultsPerPage", ((DatasourceQuestion)q).ResultsPerPage.ToString()));
                            }

                            // SearchAll defaults to true, so only false is written.
                            if (!((DatasourceQuestion)q).SearchAll)
                            {
                                // Reached only when SearchAll is false, so the text written is
                                // whatever GeneralFunctions.ToBool returns for false.
                                question.Add(new XAttribute("SearchAll", GeneralFunctions.ToBool(((DatasourceQuestion)q).SearchAll)));
                            }

                            // RefreshPeriod is written only when LiveRefresh is on. Otherwise its
                            // value is not saved.
                            if (((DatasourceQuestion)q).LiveRefresh)
                            {
                                question.Add(new XAttribute("LiveRefresh", "True"));
                                // Example: LiveRefresh on with RefreshPeriod 30 writes LiveRefresh
                                // "True" and RefreshPeriod "30". LiveRefresh off with the same
                                // period writes neither attribute.
                                question.Add(new XAttribute("RefreshPeriod", ((DatasourceQuestion)q).RefreshPeriod.ToString()));
                            }

                            if (!string.IsNullOrEmpty(((DatasourceQuestion)q).NoResultsMessage))
                            {
                                question.Add(new XAttribute("NoResultsMessage", ((DatasourceQuestion)q).NoResultsMessage));
                            }
                        }

                        if (q is UserPromptQuestion)
                        {
                            // upq is q cast once. The few later lines that still cast q again get
                            // the same instance, so either form reads the same values.
                            UserPromptQuestion upq = (UserPromptQuestion)q;

                            // Alphanumeric is the default validation type. TextRows is saved only
                            // for that type, and ValidationType only for the others.
                            if (upq.ValidationType == ValidationType.Text)
                            {
                                if (upq.TextRows > 0)
                                {
                                    question.Add(new XAttribute("TextRows", upq.TextRows.ToString()));
                                }
                            }
                            else
                            {
                                question.Add(new XAttribute("ValidationType", ((int)upq.ValidationType).ToString()));
                            }

                            // MaxLength is not saved for LongText or Currency, even when it is
                            // set.
                            if (upq.MaxLength > 0 && upq.ValidationType != ValidationType.Image && upq.ValidationType != ValidationType.Currency)
                            {
                                question.Add(new XAttribute("MaxLength", upq.MaxLength.ToString()));
                            }

                            if (((UserPromptQuestion)q).TextBoxWidth > 0)
                            {
                                question.Add(new XAttribute("Width", upq.TextBoxWidth.ToString()));
                            }

                            // The flag is dropped for every other validation type, so a
                            // right-aligned Text prompt saves no alignment.
                            if (upq.IsRightAligned)
                            {
                                // Only Numeric and Numeric (Money) question types are able to change the alignment.
                                if (upq.ValidationType == ValidationType.Numeric || upq.ValidationType == ValidationType.Currency)
                                {
                                    question.Add(new XAttribute("RightAligned", "True"));
                                }
                            }

                            // The numeric-format defaults are 2 decimal places, "$" for both code
                            // and symbol, positive pattern 0 and negative pattern 1. Only
                            // differing values are written.
                            if (upq.DecimalPlaces != 2)
                            {
                                // These format settings are checked for every UserPromptQuestion,
                                // whatever its ValidationType, so a Text prompt whose CurrencyCode
                                // is "EUR" still writes CurrencyCode. The string tests are
                                // ordinal, so anything but exactly "$" is written.
                                question.Add(new XAttribute("DecimalPlaces", upq.DecimalPlaces.ToString()));
                            }
                            if (upq.CurrencyCode != "$")
                            {
                                question.Add(new XAttribute("CurrencyCode", upq.CurrencyCode));
                            }
                            if (upq.CurrencySymbol != "$")
                            {
                                question.Add(new XAttribute("CurrencySymbol", upq.CurrencySymbol));
                            }
                            if (upq.CurrencyPositivePattern != 0)
                            {
                                question.Add(new XAttribute("PositivePattern", upq.CurrencyPositivePattern.ToString()));
                            }
                            if (((UserPromptQuestion)q).CurrencyNegativePattern != 1)
                            {
                                question.Add(new XAttribute("NegativePattern", upq.CurrencyNegativePattern.ToString()));
                            }
                            if (upq.WeekdaysOnly)
                            {
                                question.Add(new XAttribute("WeekdaysOnly", "True"));
                            }
                        }

                        // The default text position depends on the question type: None for labels
                        // and Top for everything else. Example: a label at Top is written, a text
                        // box at Top is not.
                        if ((q.QuestionTypeID != QuestionType.QuestionTypeEnum.Label && q.TextPosition != TextPosition.Top) ||
                            (q.QuestionTypeID == QuestionType.QuestionTypeEnum.Label && q.TextPosition != TextPosition.None))
                        {
                            // Written as the enum member name through Enum.GetName, not as an
                            // integer. Renaming a TextPosition member therefore changes saved
                            // files, while renumbering does not.
                            question.Add(new XAttribute("TextPosition", Enum.GetName(typeof(TextPosition), q.TextPosition)));

                            if (q.TextPosition == TextPosition.Left)
                            {
                                // Left-positioned questions default to Pixel width with LQWidth
                                // 150. WidthType and LQWidth are written together whenever either
                                // one differs, so a loader sees both or neither.
                                if (q.WidthType != WidthType.Pixel || q.LeftQuestionWidth != 150)
                                {
                                    question.Add(new XAttribute("WidthType", Enum.GetName(typeof(WidthType), q.WidthType)));
                                    // Example: Left with Pixel and 200 writes WidthType "Pixel"
                                    // and LQWidth "200". Left with Pixel and 150 writes neither. A
                                    // Top question with any width writes neither, because this
                                    // block is only reached for Left.
                                    question.Add(new XAttribute("LQWidth", q.LeftQuestionWidth.ToString()));
                                }
                            }
                        }

                        if (!string.IsNullOrEmpty(q.CssStyle))
                        {
                            question.Add(new XAttribute("CssClass", q.CssStyle));
                        }

                        if (!string.IsNullOrEmpty(q.DefaultValue))
                        {
                            // DefaultValue is checked for every question type, not only for the
                            // subtypes handled above, and is left out when null or empty.
                            question.Add(new XAttribute("DefaultValue", q.DefaultValue));
                        }

                        if (q is GroupLogicQuestion)
                        {
                            // A question-level default reference is not written for dropdown
                            // displays. Those store their defaults on each answer instead, further
                            // down.
                            if (((GroupLogicQuestion)q).DefaultQuestionReference != Guid.Empty && q.DisplayType != QuestionDisplayType.Dropdown && q.DisplayType != QuestionDisplayType.MultiSelectDropdown)
                            {
                                question.Add(new XAttribute("DefaultQuestionReference", ((GroupLogicQuestion)q).DefaultQuestionReference.ToString()));
                            }

                            if (((GroupLogicQuestion)q).DisplayDirection != Model.DisplayDirection.Vertical)
                            {
                                // Vertical is left out. Any other direction is written as its
                                // integer value.
                                question.Add(new XAttribute("DisplayDirection", ((int)((GroupLogicQuestion)q).DisplayDirection).ToString()));
                            }
                        }

                        // Content-library settings in this block are written only for visible
                        // questions. RepeatParentAnswer and RepeatParentField are written further
                        // down whatever the visibility.
                        if (q is ContentLibraryQuestion && q.Visibility)
                        {
                            if (((ContentLibraryQuestion)q).AllowAddToContentLibrary)
                            {
                                // Add-to-library options apply only to the TextBox and TextArea
                                // displays.
                                if (q.DisplayType == QuestionDisplayType.TextBox || q.DisplayType == QuestionDisplayType.TextArea)
                                {
                                    if (((ContentLibraryQuestion)q).AllowAddToContentLibrary)
                                    {
                                        question.Add(new XAttribute("AllowAddToContentLibrary", "True"));
                                    }

                                    if (((ContentLibraryQuestion)q).ContentFolder != Guid.Empty)
                                    {
                                        // The folder Guid and the folder name are written
                                        // independently, so either can appear without the other.
                                        question.Add(new XAttribute("ContentFolder", ((ContentLibraryQuestion)q).ContentFolder.ToString()));
                                    }

                                    if (!string.IsNullOrEmpty(((ContentLibraryQuestion)q).ContentFolderName))
                                    {
                                        question.Add(new XAttribute("ContentFolderName", ((ContentLibraryQuestion)q).ContentFolderName));
                                    }
                                }
                            }

                            if (((ContentLibraryQuestion)q).ContentTypeRestriction != ContentType.None)
                            {
                                // None is left out. Any other restriction is written as its
                                // integer, and several later checks in this block depend on the
                                // same value.
                                question.Add(new XAttribute("ContentTypeRestriction", ((int)((ContentLibraryQuestion)q).ContentTypeRestriction).ToString()));
                            }

                            // A hidden content-library question always writes its fixed content
                            // item Guid, even when it is Guid.Empty.
                            if (q.DisplayType == QuestionDisplayType.ExistingContentItem)
                            {
                                // Because this sits inside the visibility test, the Guid is
                                // written only for a visible question with the ExistingContentItem
                                // display. An invisible one, including any hidden auto logic
                                // question that is not visible, saves no ContentItemGuid.
                                question.Add(new XAttribute("ContentItemGuid", ((ContentLibraryQuestion)q).ExistingContentItemGuid.ToString()));
                            }

                            if (((ContentLibraryQuestion)q).ContentFolderRestriction != Guid.Empty)
                            {
                                // The restriction folder Guid and its name are written
                                // independently, each left out at its empty value.
                                question.Add(new XAttribute("RestrictionFolder", ((ContentLibraryQuestion)q).ContentFolderRestriction.ToString()));
                            }

                            if (!string.IsNullOrEmpty(((ContentLibraryQuestion)q).ContentFolderRestrictionName))
                            {
                                question.Add(new XAttribute("RestrictionFolderName", ((ContentLibraryQuestion)q).ContentFolderRestrictionName));
                            }

                            if (((ContentLibraryQuestion)q).AllowEdit)
                            {
                                question.Add(new XAttribute("AllowEdit", "True"));
                            }

                            if (((ContentLibraryQuestion)q).ContentTypeRestriction == ContentType.DocumentFragment && ((ContentLibraryQuestion)q).KeepSourceFormatting)
                            {
                                // A KeepSourceFormatting flag set on any other content type is not
                                // saved.
                                question.Add(new XAttribute("KeepSourceFormatting", "True"));
                            }

                            // An attachment file name applies only to File and String content.
                            // Valid extensions apply to those two and to Image.
                            if (((ContentLibraryQuestion)q).ContentTypeRestriction == ContentType.Attachment || ((ContentLibraryQuestion)q).ContentTypeRestriction == ContentType.Audio)
                            {
                                // The types tested here are Attachment and Audio. An Image
                                // question drops AttachmentFileName but can still write
                                // ValidExtensions below.
                                if (!string.IsNullOrEmpty(((ContentLibraryQuestion)q).AttachmentFileName))
                                {
                                    question.Add(new XAttribute("AttachmentFileName", ((ContentLibraryQuestion)q).AttachmentFileName));
                                }
                            }

                            if (((ContentLibraryQuestion)q).ContentTypeRestriction == ContentType.Attachment || ((ContentLibraryQuestion)q).ContentTypeRestriction == ContentType.Audio || ((ContentLibraryQuestion)q).ContentTypeRestriction == ContentType.Image)
                            {
                                if (!string.IsNullOrEmpty(((ContentLibraryQuestion)q).ValidExtensions))
                                {
                                    question.Add(new XAttribute("ValidExtensions", ((ContentLibraryQuestion)q).ValidExtensions));
                                }
                            }
                        }

                        if (q is RichTextQuestion)
                        {
                            // Each toolbar flag below is written as "True" only when set, and
                            // false leaves no attribute. TextRows here shares its attribute name
                            // with the UserPromptQuestion setting.
                            if (((RichTextQuestion)q).TextRows > 0)
                            {
                                question.Add(new XAttribute("TextRows", ((RichTextQuestion)q).TextRows.ToString()));
                            }

                            if (((RichTextQuestion)q).ShowBullets)
                            {
                                question.Add(new XAttribute("ShowBullets", "True"));
                            }

                            if (((RichTextQuestion)q).ShowCopyAndPaste)
                            {
                                question.Add(new XAttribute("ShowCopyAndPaste", "True"));
                            }

                            if (((RichTextQuestion)q).ShowHyperlink)
                            {
                                question.Add(new XAttribute("ShowHyperlink", "True"));
                            }

                            if (((RichTextQuestion)q).ShowSpellCheck)
                            {
                                question.Add(new XAttribute("ShowSpellCheck", "True"));
                            }

                            if (((RichTextQuestion)q).ShowStyles)
                            {
                                question.Add(new XAttribute("ShowStyles", "True"));
                            }

                            if (((RichTextQuestion)q).ShowTables)
                            {
                                question.Add(new XAttribute("ShowTables", "True"));
                            }

                            if (((RichTextQuestion)q).ShowProtectedFields)
                            {
                                question.Add(new XAttribute("ShowProtectedFields", "True"));
                            }

                        }

                        if (q is NumericQuestion)
                        {
                            if (((NumericQuestion)q).Width > 0)
                            {
                                // As with the other Width attributes, zero or negative values are
                                // left out.
                                question.Add(new XAttribute("Width", ((NumericQuestion)q).Width.ToString()));
                            }

                            // Numeric defaults are Maximum 100, Minimum 0 and Increment 1. An
                            // increment of 1 or less is never written.
                            if (((NumericQuestion)q).MaximumValue != 100)
                            {
                                // Example: Maximum 50 is written, Maximum 100 is not. Minimum -10
                                // is written, Minimum 0 is not.
                                question.Add(new XAttribute("Maximum", ((NumericQuestion)q).MaximumValue.ToString()));
                            }

                            if (((NumericQuestion)q).MinimumValue != 0)
                            {
                                question.Add(new XAttribute("Minimum", ((NumericQuestion)q).MinimumValue.ToString()));
                            }

                            if (((NumericQuestion)q).Increment > 1)
                            {
                                // Only an increment greater than 1 is written, so 5 appears as "5"
                                // and 1 produces nothing.
                                question.Add(new XAttribute("Increment", ((NumericQuestion)q).Increment.ToString()));
                            }
                        }

                        if (q is ButtonQuestion)
                        {
                            if (((ButtonQuestion)q).ButtonType != ButtonType.Toggle)
                            {
                                // Toggle is left out. Any other button type is written as its
                                // integer.
                                question.Add(new XAttribute("ButtonType", ((int)((ButtonQuestion)q).ButtonType).ToString()));
                            }

                            if (!string.IsNullOrEmpty(((ButtonQuestion)q).Title))
                            {
                                question.Add(new XAttribute("Title", ((ButtonQuestion)q).Title));
                            }

                            if (!string.IsNullOrEmpty(((ButtonQuestion)q).Badge))
                            {
                                question.Add(new XAttribute("Badge", ((ButtonQuestion)q).Badge));
                            }

                            // Colours are left out only when null. An empty string is still
                            // written as an empty attribute.
                            if (((ButtonQuestion)q).BackColour != null)
                            {
                                question.Add(new XAttribute("BackColour", ((ButtonQuestion)q).BackColour));
                            }

                            if (((ButtonQuestion)q).BackToggleColour != null)
                            {
                                question.Add(new XAttribute("BackToggleColour", ((ButtonQuestion)q).BackToggleColour));
                            }

                            if (((ButtonQuestion)q).BackColourDark != null)
                            {
                                question.Add(new XAttribute("BackColourDark", ((ButtonQuestion)q).BackColourDark));
                            }

                            if (((ButtonQuestion)q).BackToggleColourDark != null)
                            {
                                question.Add(new XAttribute("BackToggleColourDark", ((ButtonQuestion)q).BackToggleColourDark));
                            }

                            if (((ButtonQuestion)q).FocusRingColour != null)
                            {
                                question.Add(new XAttribute("FocusRingColour", ((ButtonQuestion)q).FocusRingColour));
                            }

                            if (((ButtonQuestion)q).Size != ButtonSize.Medium)
                            {
                                // Medium is left out. Any other size is written as its integer.
                                question.Add(new XAttribute("ButtonSize", ((int)((ButtonQuestion)q).Size).ToString()));
                            }

                            if (!string.IsNullOrEmpty(((ButtonQuestion)q).Icon))
                            {
                                question.Add(new XAttribute("Icon", ((ButtonQuestion)q).Icon));
                            }

                            // NewTab is written only alongside a LaunchUrl.
                            if (!string.IsNullOrEmpty(((ButtonQuestion)q).LaunchUrl))
                            {
                                question.Add(new XAttribute("LaunchUrl", ((ButtonQuestion)q).LaunchUrl));
                                // NewTab is written through ToString in both of its states, but
                                // only with a LaunchUrl. Without one, its value is not saved.
                                question.Add(new XAttribute("NewTab", ((ButtonQuestion)q).NewTab.ToString()));
                            }

                            if (((ButtonQuestion)q).GoToPageGuid != Guid.Empty)
                            {
                                // The page and project group targets are written independently,
                                // each left out at Guid.Empty.
                                question.Add(new XAttribute("GoToPageGuid", ((ButtonQuestion)q).GoToPageGuid.ToString()));
                            }

                            if (((ButtonQuestion)q).GoToProjectGroupGuid != Guid.Empty)
                            {
                                question.Add(new XAttribute("GoToProjectGroupGuid", ((ButtonQuestion)q).GoToProjectGroupGuid.ToString()));
                            }
                        }

                        // SaveToAnswerFile is written only for visible questions. AnswerFileLabel
                        // is always written with it.
                        if (q.Visibility && q.SaveToAnswerFile && !isHiddenAutoLogic)
                        {
                            // The label is written even when it is empty.
                            question.Add(new XAttribute("SaveToAnswerFile", "True"));
                            question.Add(new XAttribute("AnswerFileLabel", q.SaveToAnswerFileLabel));
                        }

                        // The cast is safe only because the Datasource type ID is assumed to
                        // always belong to a DatasourceQuestion. The same assumption is made for
                        // Barcode, GroupLogic and Custom below.
                        if (q.QuestionTypeID == QuestionType.QuestionTypeEnum.Datasource && ((DatasourceQuestion)q).AllowUserUpload)
                        {
                            // The type-ID test comes first, so the && keeps the cast from running
                            // on any other question type.
                            question.Add(new XAttribute("AllowUserUpload", "True"));
                        }

                        if (q.QuestionTypeID == QuestionType.QuestionTypeEnum.Datasource)
                        {
                            // Display fields are written only when custom ones are set. Sort
                            // fields are always written, one element per entry.
                            if (((DatasourceQuestion)q).HasCustomDisplayFields)
                            {
                                foreach (DisplayField field in ((DatasourceQuestion)q).DisplayFields)
                                {
                                    XElement displayField = new XElement("DisplayField");
                                    // Name is written for every display field.
                                    displayField.Add(new XAttribute("Name", field.Name));

                                    // ColumnTitle is left out when it is empty or exactly equal to
                                    // Name under ordinal comparison.
                                    if (!string.IsNullOrEmpty(field.ColumnTitle) && !field.ColumnTitle.Equals(field.Name, StringComparison.Ordinal))
                                    {
                                        // Example: Name "Amount" with ColumnTitle "Amount" writes
                                        // no ColumnTitle, while ColumnTitle "amount" is written,
                                        // because the ordinal comparison is case-sensitive.
                                        displayField.Add(new XAttribute("ColumnTitle", field.ColumnTitle));
                                    }

                                    if (field.Link != LinkType.None)
                                    {
                                        // The enum is passed as an object, so XAttribute writes
                                        // its member name through ToString rather than an integer.
                                        displayField.Add(new XAttribute("Link", field.Link));
                                    }

                                    // Sortable defaults to true, so only false is written.
                                    if (!field.Sortable)
                                    {
                                        // Reached only for false, and a bool passed straight to
                                        // XAttribute is written as lower-case "false".
                                        displayField.Add(new XAttribute("Sortable", field.Sortable));
                                    }

                                    if (field.OperationsDropdown)
                                    {
                                        // Written as lower-case "true", because the bool goes to
                                        // XAttribute unconverted.
                                        displayField.Add(new XAttribute("OperationsDropdown", field.OperationsDropdown));
                                    }

                                    if (!string.IsNullOrEmpty(field.Formula))
                                    {
                                        displayField.Add(new XAttribute("Formula", field.Formula));
                                    }

                                    question.Add(displayField);
                                }
                            }
                            // Sort fields keep their list order, and each writes its Name and its
                            // Direction as an integer. An empty list writes no SortField elements.
                            foreach (Cybevex.Model.SortField sortField in ((DatasourceQuestion)q).SortFields)
                            {
                                XElement xSortField = new XElement("SortField");
                                xSortField.Add(new XAttribute("Name", sortField.Name));
                                xSortField.Add(new XAttribute("Direction", ((int)sortField.Direction).ToString()));

                                question.Add(xSortField);
                            }
                        }

                        if (q.QuestionTypeID == QuestionType.QuestionTypeEnum.Barcode)
                        {
                            // BarcodeType is cast through long to int, so values outside the int
                            // range wrap around. Rotation uses the invariant culture so that the
                            // decimal separator is always ".".
                            question.Add(new XAttribute("BarcodeType", ((int)(long)((BarcodeQuestion)q).BarcodeType).ToString()));
                            question.Add(new XAttribute("BarcodeSubType", ((BarcodeQuestion)q).BarcodeSubType.ToString()));
                            question.Add(new XAttribute("BarcodeCodeLocation", ((int)((BarcodeQuestion)q).BarcodeCodeLocation).ToString()));
                            // Example: a rotation of 12.5 is written as "12.5" even when the
                            // running culture uses a comma as its decimal separator.
                            question.Add(new XAttribute("Rotation", ((BarcodeQuestion)q).Rotation.ToString(CultureInfo.InvariantCulture.NumberFormat)));

                            if (((BarcodeQuestion)q).Columns > 0)
                            {
                                // Columns and Rows are left out at zero or below.
                                question.Add(new XAttribute("Columns", ((BarcodeQuestion)q).Columns.ToString()));
                            }

                            if (((BarcodeQuestion)q).Rows > 0)
                            {
                                question.Add(new XAttribute("Rows", ((BarcodeQuestion)q).Rows.ToString()));
                            }
                        }

                        if (q is ContentLibraryQuestion)
                        {
                            //match to source question for repeat parents
                            if (((ContentLibraryQuestion)q).RepeatParentAnswer != Guid.Empty)
                            {
                                // The answer Guid takes precedence. When both it and a field name
                                // are set, only RepeatParentAnswerGuid is written and the field
                                // name is not saved.
                                question.Add(new XAttribute("RepeatParentAnswerGuid", ((ContentLibraryQuestion)q).RepeatParentAnswer.ToString()));
                            }
                            else if (!string.IsNullOrEmpty(((ContentLibraryQuestion)q).RepeatParentField))
                            {
                                question.Add(new XAttribute("RepeatParentFieldName", ((ContentLibraryQuestion)q).RepeatParentField));
                            }
                        }

                        if (q is InkQuestion)
                        {
                            // Upload is the default background source. Its image settings are
                            // written only for Upload, and BGSource and the QR references only for
                            // the other sources.
                            if (((InkQuestion)q).BackgroundSource == BackgroundSource.StaticImage)
                            {
                                // The branch tests BackgroundSource.StaticImage. That source
                                // writes no BGSource, so a missing BGSource stands for
                                // StaticImage, and its image and upload settings are written only
                                // here.
                                if (!string.IsNullOrEmpty(((InkQuestion)q).BackgroundImage))
                                {
                                    question.Add(new XAttribute("BackgroundImage", ((InkQuestion)q).BackgroundImage));
                                }

                                if (((InkQuestion)q).AllowBackgroundUpload)
                                {
                                    question.Add(new XAttribute("AllowBackgroundUpload", "True"));
                                }
                            }
                            else
                            {
                                // Every source other than StaticImage writes BGSource as its
                                // integer, and BackgroundImage and AllowBackgroundUpload are then
                                // not saved, even when they are set.
                                question.Add(new XAttribute("BGSource", ((int)((InkQuestion)q).BackgroundSource).ToString()));

                                if (((InkQuestion)q).BackgroundQRQuestionGuid != Guid.Empty)
                                {
                                    question.Add(new XAttribute("BackgroundQR", ((InkQuestion)q).BackgroundQRQuestionGuid.ToString()));

                                    // The answer reference is written only when its question
                                    // reference is also set.
                                    if (((InkQuestion)q).BackgroundQRAnswerGuid != Guid.Empty)
                                    {
                                        question.Add(new XAttribute("BackgroundAR", ((InkQuestion)q).BackgroundQRAnswerGuid.ToString()));
                                    }
                                }
                            }

                            if (((InkQuestion)q).AllowZoom)
                            {
                                // ThumbnailMaxWidth and ThumbnailMaxHeight set without AllowZoom
                                // are not saved.
                                question.Add(new XAttribute("AllowZoom", "True"));

                                // Thumbnail limits are written only when zoom is allowed. Zero
                                // means no limit and is left out.
                                if (((InkQuestion)q).ThumbnailMaxWidth != 0)
                                {
                                    question.Add(new XAttribute("ThumbnailMaxWidth", ((InkQuestion)q).ThumbnailMaxWidth.ToString()));
                                }

                                if (((InkQuestion)q).ThumbnailMaxHeight != 0)
                                {
                                    question.Add(new XAttribute("ThumbnailMaxHeight", ((InkQuestion)q).ThumbnailMaxHeight.ToString()));
                                }
                            }

                            if (((InkQuestion)q).IncludeBackground)
                            {
                                question.Add(new XAttribute("IncludeBackground", "True"));
                            }

                            // -16777216 is the default ink colour and is left out.
                            if (((InkQuestion)q).InkColour != -16777216)
                            {
                                // The int is passed as an object, so XAttribute writes its plain
                                // decimal text, minus sign included.
                                question.Add(new XAttribute("InkColour", ((InkQuestion)q).InkColour));
                            }

                            if (((InkQuestion)q).AllowInkColourChoice)
                            {
                                question.Add(new XAttribute("AllowInkColourChoice", "True"));
                            }

                            if (((InkQuestion)q).ResizeBackgroundImage)
                            {
                                // Background sizing set while resizing is off is not saved.
                                question.Add(new XAttribute("ResizeBackgroundImage", "True"));

                                // Background sizing is written only when resizing is on. Sizes use
                                // the invariant culture, and Pixel is the default unit.
                                if (((InkQuestion)q).ImageSettings.MaxHeight != 0)
                                {
                                    question.Add(new XAttribute("BackMaxHeight", ((InkQuestion)q).ImageSettings.MaxHeight.ToString(CultureInfo.InvariantCulture.NumberFormat)));
                                }

                                if (((InkQuestion)q).ImageSettings.MaxWidth != 0)
                                {
                                    question.Add(new XAttribute("BackMaxWidth", ((InkQuestion)q).ImageSettings.MaxWidth.ToString(CultureInfo.InvariantCulture.NumberFormat)));
                                }

                                if (((InkQuestion)q).ImageSettings.StretchToFit)
                                {
                                    question.Add(new XAttribute("BackStretchToFit", "True"));
                                }

                                if (((InkQuestion)q).ImageSettings.UnitOfMeasure != UnitsOfMeasure.Pixels)
                                {
                                    // The unit is passed as an int, so it is written as a number.
                                    // Pixels is left out.
                                    question.Add(new XAttribute("BackUnitOfMeasure", (int)((InkQuestion)q).ImageSettings.UnitOfMeasure));
                                }
                            }
                        }

                        if (q is CustomQuestion)
                        {
                            // Written for every custom question, through ToString.
                            question.Add(new XAttribute("CustomQuestionTypeId", ((CustomQuestion)q).CustomQuestionTypeId.ToString()));
                            // The cast assumes Inputs is a Collection<RoutingOption> at run time.
                            // Any other type throws and ends the save.
                            foreach (RoutingOption option in (Collection<RoutingOption>)((CustomQuestion)q).Inputs)
                            {
                                var inputNode = new XElement("Input");
                                // Each input writes its Guid, element type, routing type and
                                // integer source type. The question, answer, field, fixed value
                                // and key references follow only when set.
                                inputNode.Add(new XAttribute("InputGuid", option.RoutingOptionGuid.ToString()));
                                inputNode.Add(new XAttribute("InputTypeId", option.ElementTypeId.ToString()));
                                inputNode.Add(new XAttribute("RoutingTypeId", option.RoutingTypeId.ToString()));
                                inputNode.Add(new XAttribute("InputSourceTypeId", (int)option.SourceType));

                                if (option.QuestionGuid != Guid.Empty)
                                {
                                    inputNode.Add(new XAttribute("InputQuestionGuid", option.QuestionGuid.ToString()));
                                }

                                if (option.AnswerGuid != Guid.Empty)
                                {
                                    inputNode.Add(new XAttribute("InputAnswerGuid", option.AnswerGuid.ToString()));
                                }

                                if (!string.IsNullOrEmpty(option.FieldName))
                                {
                                    inputNode.Add(new XAttribute("InputFieldName", option.FieldName));
                                }

                                if (!string.IsNullOrEmpty(option.FixedValue))
                                {
                                    inputNode.Add(new XAttribute("InputFixedValue", option.FixedValue));
                                }

                                if (!string.IsNullOrEmpty(option.Key))
                                {
                                    inputNode.Add(new XAttribute("InputKey", option.Key));
                                }

                                question.Add(inputNode);
                            }
                        }

                        if (q is ValidationQuestion)
                        {
                            // An empty ValidationRules element is still written when purging
                            // leaves no clauses. This differs from the Rules and Filters branches,
                            // which then write nothing.
                            var rulesRootNode = new XElement("ValidationRules");
                            // The single rule is wrapped in a one-item list because PurgeClauses
                            // and CreateValidationRules both work on lists of clauses.
                            var clauses = new List<Clause>();

                            clauses.Add(((ValidationQuestion)q).ValidationRule);
                            clauses = PurgeClauses(clauses);

                            if (clauses.Count > 0)
                            {
                                // CreateValidationRules is called only with a non-empty list after
                                // purging. Otherwise rulesRootNode stays empty and is still added
                                // below.
                                CreateValidationRules(rulesRootNode, clauses);
                            }
                            question.Add(rulesRootNode);
                        }

                        // This is separate from the ValidationQuestion block, so a question with
                        // both gets two ValidationRules elements.
                        if (q.HasValidationRules)
                        {
                            var rulesRootNode = new XElement("ValidationRules");

                            // Rules keep their list order. Each writes ID, RuleType,
                            // ComparisonType, Expression and Message, the two enums as integers.
                            foreach (var rule in q.Validations)
                            {
                                var ruleNode = new XElement("Rule");
                                ruleNode.Add(new XAttribute("ID", rule.Id.ToString()));
                                ruleNode.Add(new XAttribute("RuleType", (int)rule.RuleType));
                                ruleNode.Add(new XAttribute("ComparisonType", (int)rule.ComparisonType));
                                // Expression and Message are written for every rule, even when
                                // empty. Rule translations later find this element through its ID
                                // attribute, which holds the rule's Id as text.
                                ruleNode.Add(new XAttribute("Expression", rule.Expression));
                                ruleNode.Add(new XAttribute("Message", rule.Message));
                                rulesRootNode.Add(ruleNode);
                            }

                            question.Add(rulesRootNode);
                        }

                        if (q.QuestionTypeID == QuestionType.QuestionTypeEnum.Chart)
                        {
                            var propertiesRootNode = new XElement("ChartProperties");
                            // The cast relies on the Chart type ID, as the other type-ID checks
                            // do.
                            ChartQuestion chartQuestion = (ChartQuestion)q;

                            // For the chart, the area and both axes, a colour of -1 is the
                            // default, as are a Solid dash and width 1. The legend and series
                            // colours are always written.
                            if (chartQuestion.Chart.BackColour != -1)
                            {
                                // Chart colours are compared and written as integers, and -1 is
                                // the value that is left out.
                                propertiesRootNode.Add(new XAttribute("BackColour", chartQuestion.Chart.BackColour.ToString()));
                            }

                            if (chartQuestion.Chart.BorderlineColour != -1)
                            {
                                propertiesRootNode.Add(new XAttribute("BorderlineColour", chartQuestion.Chart.BorderlineColour.ToString()));
                            }

                            if (chartQuestion.Chart.BorderlineDashStyle != ChartBorderlineDashStyle.Solid)
                            {
                                propertiesRootNode.Add(new XAttribute("BorderlineDashStyle", ((int)chartQuestion.Chart.BorderlineDashStyle).ToString()));
                            }

                            if (chartQuestion.Chart.BorderlineWidth != 1)
                            {
                                propertiesRootNode.Add(new XAttribute("BorderlineWidth", chartQuestion.Chart.BorderlineWidth.ToString()));
                            }

                            if (chartQuestion.Chart.ColourPalette != ChartColourPalette.Default)
                            {
                                propertiesRootNode.Add(new XAttribute("ColourPalette", ((int)chartQuestion.Chart.ColourPalette).ToString()));
                            }

                            if (!string.IsNullOrEmpty(chartQuestion.Chart.Title))
                            {
                                propertiesRootNode.Add(new XAttribute("Title", chartQuestion.Chart.Title));
                            }

                            foreach (Series series in chartQuestion.Chart.Series)
                            {
                                var seriesNode = new XElement("Series");

                                if (series.ChartType != ChartType.Column)
                                {
                                    seriesNode.Add(new XAttribute("ChartType", ((int)series.ChartType).ToString()));
                                }
                                if (!string.IsNullOrEmpty(series.Name))
                                {
                                    seriesNode.Add(new XAttribute("Name", series.Name));
                                }
                                // The data question and the categories and value answers are
                                // written for every series, even when they are empty, and so are
                                // both series colours.
                                seriesNode.Add(new XAttribute("DataQuestionGuid", series.DataQuestionGuid.ToString()));
                                seriesNode.Add(new XAttribute("CategoriesAnswer", series.CategoriesAnswer.ToString()));
                                seriesNode.Add(new XAttribute("ValueAnswer", series.ValueAnswer.ToString()));
                                seriesNode.Add(new XAttribute("BackColour", series.BackColour.ToString()));
                                seriesNode.Add(new XAttribute("BorderlineColour", series.BorderlineColour.ToString()));

                                // A series palette is written only when the chart's own palette is
                                // not Default, even if the series has its own value.
                                if (chartQuestion.Chart.ColourPalette != ChartColourPalette.Default)
                                {
                                    seriesNode.Add(new XAttribute("ColourPalette", ((int)series.ColourPalette).ToString()));
                                }
                                if (series.BorderlineDashStyle != ChartBorderlineDashStyle.Solid)
                                {
                                    seriesNode.Add(new XAttribute("BorderlineDashStyle", ((int)series.BorderlineDashStyle).ToString()));
                                }

                                if (series.BorderlineWidth != 1)
                                {
                                    seriesNode.Add(new XAttribute("BorderlineWidth", series.BorderlineWidth.ToString()));
                                }

                                if (series.DataPointLabel != ChartDataPointLabel.None)
                                {
                                    seriesNode.Add(new XAttribute("DataPointLabel", ((int)series.DataPointLabel).ToString()));
                                }

                                propertiesRootNode.Add(seriesNode);
                            }

                            var legendRootNode = new XElement("Legend");

                            if (!chartQuestion.Chart.Legend.IsVisible)
                            {
                                legendRootNode.Add(new XAttribute("Visibility", "False"));
                            }
                            // Docking, Alignment and both legend colours are written for every
                            // chart as integers. Visibility is written only as "False".
                            legendRootNode.Add(new XAttribute("Docking", ((int)chartQuestion.Chart.Legend.Docking).ToString()));
                            legendRootNode.Add(new XAttribute("Alignment", ((int)chartQuestion.Chart.Legend.Alignment).ToString()));
                            legendRootNode.Add(new XAttribute("BackColour", chartQuestion.Chart.Legend.BackColour.ToString()));
                            legendRootNode.Add(new XAttribute("BorderlineColour", chartQuestion.Chart.Legend.BorderlineColour.ToString()));

                            if (chartQuestion.Chart.Legend.BorderlineDashStyle != ChartBorderlineDashStyle.Solid)
                            {
                                legendRootNode.Add(new XAttribute("BorderlineDashStyle", ((int)chartQuestion.Chart.Legend.BorderlineDashStyle).ToString()));
                            }
                            if (chartQuestion.Chart.Legend.BorderlineWidth != 1)
                            {
                                legendRootNode.Add(new XAttribute("BorderlineWidth", chartQuestion.Chart.Legend.BorderlineWidth.ToString()));
                            }

                            propertiesRootNode.Add(legendRootNode);

                            var chartAreaRootNode = new XElement("ChartArea");

                            if (chartQuestion.Chart.ChartArea.Is3D)
                            {
                                // 3D is written only as "True". A flat chart area leaves it out.
                                chartAreaRootNode.Add(new XAttribute("Enable3D", "True"));
                            }

                            if (chartQuestion.Chart.ChartArea.BackColour != -1)
                            {
                                chartAreaRootNode.Add(new XAttribute("BackColour", chartQuestion.Chart.ChartArea.BackColour.ToString()));
                            }

                            if (chartQuestion.Chart.ChartArea.BorderlineColour != -1)
                            {
                                chartAreaRootNode.Add(new XAttribute("BorderlineColour", chartQuestion.Chart.ChartArea.BorderlineColour.ToString()));
                            }

                            if (chartQuestion.Chart.ChartArea.BorderlineDashStyle != ChartBorderlineDashStyle.Solid)
                            {
                                chartAreaRootNode.Add(new XAttribute("BorderlineDashStyle", ((int)chartQuestion.Chart.ChartArea.BorderlineDashStyle).ToString()));
                            }

                            if (chartQuestion.Chart.ChartArea.BorderlineWidth != 1)
                            {
                                chartAreaRootNode.Add(new XAttribute("BorderlineWidth", chartQuestion.Chart.ChartArea.BorderlineWidth.ToString()));
                            }

                            propertiesRootNode.Add(chartAreaRootNode);

                            var axisXRootNode = new XElement("AxisX");

                            if (chartQuestion.Chart.AxisX.HideTitle)
                            {
                                axisXRootNode.Add(new XAttribute("HideTitle", "True"));
                            }

                            if (!string.IsNullOrEmpty(chartQuestion.Chart.AxisX.Title))
                            {
                                axisXRootNode.Add(new XAttribute("Title", chartQuestion.Chart.AxisX.Title));
                            }

                            // Axis alignment is written for every chart, as an integer. The Y axis
                            // below follows the same rules as the X axis.
                            axisXRootNode.Add(new XAttribute("Alignment", ((int)chartQuestion.Chart.AxisX.Alignment).ToString()));

                            if (chartQuestion.Chart.AxisX.HideLabels)
                            {
                                axisXRootNode.Add(new XAttribute("HideLabels", "True"));
                            }

                            if (chartQuestion.Chart.AxisX.HideFirstAndLastLabels)
                            {
                                axisXRootNode.Add(new XAttribute("HideFirstAndLastLabels", "True"));
                            }
                            if (chartQuestion.Chart.AxisX.BorderlineColour != -1)
                            {
                                axisXRootNode.Add(new XAttribute("BorderlineColour", chartQuestion.Chart.AxisX.BorderlineColour.ToString()));
                            }

                            if (chartQuestion.Chart.AxisX.BorderlineDashStyle != ChartBorderlineDashStyle.Solid)
                            {
                                axisXRootNode.Add(new XAttribute("BorderlineDashStyle", ((int)chartQuestion.Chart.AxisX.BorderlineDashStyle).ToString()));
                            }

                            if (chartQuestion.Chart.AxisX.BorderlineWidth != 1)
                            {
                                axisXRootNode.Add(new XAttribute("BorderlineWidth", chartQuestion.Chart.AxisX.BorderlineWidth.ToString()));
                            }

                            propertiesRootNode.Add(axisXRootNode);

                            var axisYRootNode = new XElement("AxisY");

                            if (chartQuestion.Chart.AxisY.HideTitle)
                            {
                                axisYRootNode.Add(new XAttribute("HideTitle", "True"));
                            }

                            if (!string.IsNullOrEmpty(chartQuestion.Chart.AxisY.Title))
                            {
                                axisYRootNode.Add(new XAttribute("Title", chartQuestion.Chart.AxisY.Title));
                            }

                            axisYRootNode.Add(new XAttribute("Alignment", ((int)chartQuestion.Chart.AxisY.Alignment).ToString()));

                            if (chartQuestion.Chart.AxisY.HideLabels)
                            {
                                axisYRootNode.Add(new XAttribute("HideLabels", "True"));
                            }

                            if (chartQuestion.Chart.AxisY.HideFirstAndLastLabels)
                            {
                                axisYRootNode.Add(new XAttribute("HideFirstAndLastLabels", "True"));
                            }
                            if (chartQuestion.Chart.AxisY.BorderlineColour != -1)
                            {
                                axisYRootNode.Add(new XAttribute("BorderlineColour", chartQuestion.Chart.AxisY.BorderlineColour.ToString()));
                            }

                            if (chartQuestion.Chart.AxisY.BorderlineDashStyle != ChartBorderlineDashStyle.Solid)
                            {
                                axisYRootNode.Add(new XAttribute("BorderlineDashStyle", ((int)chartQuestion.Chart.AxisY.BorderlineDashStyle).ToString()));
                            }

                            if (chartQuestion.Chart.AxisY.BorderlineWidth != 1)
                            {
                                axisYRootNode.Add(new XAttribute("BorderlineWidth", chartQuestion.Chart.AxisY.BorderlineWidth.ToString()));
                            }

                            propertiesRootNode.Add(axisYRootNode);

                            question.Add(propertiesRootNode);
                        }

                        if (q is GeolocationQuestion)
                        {
                            // HighAccuracy is written through ToString in both states.
                            question.Add(new XAttribute("HighAccuracy", ((GeolocationQuestion)q).HighAccuracy.ToString()));
                        }

                        foreach (Answer a in q.Answers)
                        {
                            // Answers are written in the order of q.Answers, each as a child
                            // element of its question. ID, Guid and Name are written for every
                            // answer.
                            answer = new XElement("Answer");
                            answer.Add(new XAttribute("ID", a.ID.ToString()));
                            answer.Add(new XAttribute("Guid", a.AnswerGuid.ToString()));
                            answer.Add(new XAttribute("Name", a.Name));
                            if (!string.IsNullOrEmpty(a.FormatString))
                            {
                                // FormatString is left out when null or empty.
                                answer.Add(new XAttribute("FormatString", a.FormatString));
                            }

                            // FieldName is written only for these four question types and is
                            // always present for them. It may be empty.
                            switch (q.QuestionTypeID)
                            {
                                case QuestionType.QuestionTypeEnum.AddressPrompt:
                                case QuestionType.QuestionTypeEnum.Variable:
                                case QuestionType.QuestionTypeEnum.Datasource:
                                case QuestionType.QuestionTypeEnum.Geolocation:
                                    // Example: a GroupLogic answer never gets FieldName, even when
                                    // its DataField is set, while a Variable answer always writes
                                    // FieldName, possibly as an empty string.
                                    answer.Add(new XAttribute("FieldName", a.DataField));
                                    break;
                            }

                            if (a is LogicAnswer && ((LogicAnswer)a).HideValue == true)
                            {
                                // Written as "1" rather than "True". An answer that is not a
                                // LogicAnswer never gets this attribute.
                                answer.Add(new XAttribute("HideValue", "1"));
                            }

                            if (!string.IsNullOrEmpty(a.WritebackField))
                            {
                                // WritebackField is left out when null or empty.
                                answer.Add(new XAttribute("WritebackField", a.WritebackField));
                            }

                            if (a is LogicAnswer && !string.IsNullOrEmpty(((LogicAnswer)a).TagValue))
                            {
                                answer.Add(new XAttribute("TagValue", ((LogicAnswer)a).TagValue));
                            }

                            if (a.ImageSettings.MaxHeight != 0)
                            {
                                // These image settings are checked for answers of every question
                                // type. Zero sizes and Pixels are left out, and sizes use the
                                // invariant culture, so 12.5 becomes "12.5".
                                answer.Add(new XAttribute("ImageMaxHeight", a.ImageSettings.MaxHeight.ToString(CultureInfo.InvariantCulture.NumberFormat)));
                            }

                            if (a.ImageSettings.MaxWidth != 0)
                            {
                                answer.Add(new XAttribute("ImageMaxWidth", a.ImageSettings.MaxWidth.ToString(CultureInfo.InvariantCulture.NumberFormat)));
                            }

                            if (a.ImageSettings.StretchToFit)
                            {
                                answer.Add(new XAttribute("ImageStretchToFit", "True"));
                            }

                            if (!string.IsNullOrEmpty(a.ImageSettings.AlternativeText))
                            {
                                answer.Add(new XAttribute("AlternativeText", a.ImageSettings.AlternativeText));
                            }

                            if (a.ImageSettings.UnitOfMeasure != UnitsOfMeasure.Pixels)
                            {
                                answer.Add(new XAttribute("ImageUnitOfMeasure", (int)a.ImageSettings.UnitOfMeasure));
                            }

                            // Always written, as the text of a bool. The "by" mode and the label
                            // only follow when it is true.
                            answer.Add(new XAttribute("SaveToAnswerFile", Convert.ToString(a.SaveToAnswerFile)));

                            if (a.SaveToAnswerFile)
                            {
                                // SaveCheckedValue is the default mode. The label is written only
                                // when saving by label.
                                if (a.SaveToAnswerFileBy != Answer.SaveAnswerByEnum.SaveById)
                                {
                                    // The mode left out is SaveById. Example: SaveByLabel writes
                                    // both its integer mode and AnswerFileLabel, and SaveById
                                    // writes neither.
                                    answer.Add(new XAttribute("SaveToAnswerFileBy", (int)a.SaveToAnswerFileBy));
                                }

                                if (a.SaveToAnswerFileBy == Answer.SaveAnswerByEnum.SaveByLabel)
                                {
                                    answer.Add(new XAttribute("AnswerFileLabel", a.SaveToAnswerFileLabel));
                                }
                            }

                            if (a is VariableAnswer && !string.IsNullOrEmpty(((VariableAnswer)a).Formula))
                            {
                                // Variable and datasource answers both use the attribute name
                                // Formula, each left out when the formula is null or empty.
                                answer.Add(new XAttribute("Formula", ((VariableAnswer)a).Formula));
                            }

                            if (a is DatasourceAnswer && !string.IsNullOrEmpty(((DatasourceAnswer)a).Formula))
                            {
                                answer.Add(new XAttribute("Formula", ((DatasourceAnswer)a).Formula));
                            }

                            if (q.QuestionTypeID == QuestionType.QuestionTypeEnum.GroupLogic)
                            {
                                // The cast to GroupLogicAnswer relies on the GroupLogic type ID,
                                // as the question-level casts do.
                                if (!string.IsNullOrEmpty(((GroupLogicAnswer)a).DisplayText))
                                {
                                    answer.Add(new XAttribute("DisplayText", ((GroupLogicAnswer)a).DisplayText));
                                }

                                // Per-answer defaults apply only to dropdown displays, the reverse
                                // of the question-level reference above.
                                if (q.DisplayType == QuestionDisplayType.Dropdown || q.DisplayType == Model.QuestionDisplayType.MultiSelectDropdown)
                                {
                                    if (((GroupLogicAnswer)a).IsDefaultSelected)
                                    {
                                        // The default selection is written as "1". Default
                                        // references are left out at Guid.Empty.
                                        answer.Add(new XAttribute("DefaultSelected", "1"));
                                    }

                                    if (((GroupLogicAnswer)a).DefaultQuestionReference != Guid.Empty)
                                    {
                                        answer.Add(new XAttribute("DefaultQuestionReference", ((GroupLogicAnswer)a).DefaultQuestionReference.ToString()));
                                    }

                                    if (((GroupLogicAnswer)a).DefaultAnswerReference != Guid.Empty)
                                    {
                                        answer.Add(new XAttribute("DefaultAnswerReference", ((GroupLogicAnswer)a).DefaultAnswerReference.ToString()));
                                    }
                                }
                            }

                            if (q.QuestionTypeID == QuestionType.QuestionTypeEnum.Custom)
                            {
                                if (((CustomAnswer)a).OutputTypeId != Guid.Empty)
                                {
                                    // The Guid is passed as an object and written through
                                    // Guid.ToString().
                                    answer.Add(new XAttribute("OutputTypeId", ((CustomAnswer)a).OutputTypeId));
                                }
                            }

                            if (a.HasValidationRules)
                            {
                                // Answer-level rules have the same shape as question-level ones.
                                // The Rule translation lookup searches both and takes the first
                                // element with a matching ID in document order.
                                var rulesRootNode = new XElement("ValidationRules");

                                foreach (var rule in a.Validations)
                                {
                                    var ruleNode = new XElement("Rule");
                                    ruleNode.Add(new XAttribute("ID", rule.Id.ToString()));
                                    ruleNode.Add(new XAttribute("RuleType", (int)rule.RuleType));
                                    ruleNode.Add(new XAttribute("ComparisonType", (int)rule.ComparisonType));
                                    ruleNode.Add(new XAttribute("Expression", rule.Expression));
                                    ruleNode.Add(new XAttribute("Message", rule.Message));
                                    rulesRootNode.Add(ruleNode);
                                }

                                answer.Add(rulesRootNode);
                            }

                            if (a is DatasourceAnswer && ((DatasourceAnswer)a).DataConvertType != DataConvertType.None)
                            {
                                // Written as an integer. The ?? on the next attribute is needed
                                // because XAttribute rejects a null value.
                                answer.Add(new XAttribute("DataConvertType", (int)((DatasourceAnswer)a).DataConvertType));
                                // A null pattern is written as an empty string, so the attribute
                                // always appears alongside a non-None convert type.
                                answer.Add(new XAttribute("DataConvertPattern", ((DatasourceAnswer)a).DataConvertPattern ?? string.Empty));
                            }

                            foreach (ContentItem item in a.ContentItems)
                            {
                                XElement itemNode = new XElement("ContentItem");
                                // Id, InstanceId and ContentTypeId are written for every content
                                // item. Types other than Image, Attachment and DocumentFragment
                                // stop there.
                                itemNode.Add(new XAttribute("Id", item.ContentItemGuid.ToString()));
                                itemNode.Add(new XAttribute("InstanceId", item.ContentInstanceId.ToString()));
                                itemNode.Add(new XAttribute("ContentTypeId", (int)item.ContentTypeId));
                                switch (item.ContentTypeId)
                                {
                                    case ContentType.Image:
                                        // Image content items always write every image setting,
                                        // unlike the answer-level settings, which leave out
                                        // defaults.
                                        itemNode.Add(new XAttribute("MaxHeight", item.ImageSettings.MaxHeight.ToString(CultureInfo.InvariantCulture.NumberFormat)));
                                        itemNode.Add(new XAttribute("MaxWidth", item.ImageSettings.MaxWidth.ToString(CultureInfo.InvariantCulture.NumberFormat)));
                                        itemNode.Add(new XAttribute("UnitOfMeasure", (int)item.ImageSettings.UnitOfMeasure));
                                        // StretchToFit is written through ToString in both states.
                                        itemNode.Add(new XAttribute("StretchToFit", item.ImageSettings.StretchToFit.ToString()));
                                        itemNode.Add(new XAttribute("AlternativeText", item.ImageSettings.AlternativeText ?? string.Empty));
                                        break;
                                    case ContentType.Attachment:
                                        // The attachment name has no null fallback here, unlike
                                        // AlternativeText above.
                                        itemNode.Add(new XAttribute("AttachmentName", item.AttachmentName));
                                        break;
                                    case ContentType.DocumentFragment:
                                        if (item.KeepSourceFormatting)
                                        {
                                            itemNode.Add(new XAttribute("KeepSourceFormatting", "True"));
                                        }
                                        break;
                                }
                                answer.Add(itemNode);
                            }

                            if (a.HasPlaceholders)
                            {
                                // The placeholder helper receives the whole project as well as the
                                // answer's placeholders and the shared document flag.
                                AddPlaceholderNode(answer, a.Placeholders, multipleDocuments, source);
                            }

                            foreach (ResponseMetadataField metadata in a.ResponseMetadataFields)
                            {
                                // Each metadata field is handed to the helper in list order,
                                // together with the answer element.
                                AddResponseMetadataNode(answer, metadata);
                            }

                            // Answer conditions are written after the content items, placeholders
                            // and metadata. The Rules element goes last.
                            AddConditionsNode(answer, a.ActiveConditions);

                            // The null test comes before the rules are wrapped in a list. Null
                            // rules and rules that purge to nothing both write no Rules element.
                            if (a is AutoLogicAnswer && ((AutoLogicAnswer)a).Rules != null)
                            {
                                var clauses = new List<Clause>();

                                clauses.Add(((AutoLogicAnswer)a).Rules);
                                clauses = PurgeClauses(clauses);

                                if (clauses.Count > 0)
                                {
                                    bookmarkData = new XElement("Rules");
                                    CreateRules(bookmarkData, clauses);
                                    answer.Add(bookmarkData);
                                }
                            }

                            question.Add(answer);
                        }

                        // Question conditions are added after all answers, in this order: active,
                        // visible, editable and then mandatory. The last three pass explicit
                        // element names.
                        AddConditionsNode(question, q.ActiveConditions);
                        AddConditionsNode(question, q.VisibleConditions, "VisibleConditions");
                        AddConditionsNode(question, q.EditableConditions, "EditableConditions");
                        if (q.Mandatory == MandatoryType.Conditional && !isHiddenAutoLogic)
                        {
                            // Only Conditional questions write mandatory conditions, and hidden
                            // auto logic skips them even then.
                            AddConditionsNode(question, q.MandatoryConditions, "MandatoryConditions");
                        }

                        // Filters are written only when they are non-null and something is left
                        // after purging.
                        if (q.QuestionTypeID == QuestionType.QuestionTypeEnum.Datasource && ((DatasourceQuestion)q).Filters != null)
                        {
                            var clauses = new List<Clause>();

                            // As with rules, the filter clause is wrapped in a one-item list so it
                            // can be purged and passed to CreateFilters.
                            clauses.Add(((DatasourceQuestion)q).Filters);
                            clauses = PurgeClauses(clauses);

                            if (clauses.Count > 0)
                            {
                                bookmarkData = new XElement("Filters");
                                CreateFilters(bookmarkData, clauses);
                                question.Add(bookmarkData);
                            }
                        }

                        // The question is added to its page only after all of its attributes,
                        // child elements, answers and conditions are in place.
                        page.Add(question);
                    }

                    // A layout container is written only when the page has at least one child that
                    // is not a question. Questions are always written flat above it as well.
                    hasLayout = false;
                    // Example: a page whose children are three questions and one section sets
                    // hasLayout at the section and stops scanning. A page of questions only writes
                    // no layout container.
                    foreach (var child in pg.Children)
                    {
                        if (!(child is Question))
                        {
                            hasLayout = true;
                            break;
                        }
                    }

                    if (hasLayout)
                    {
                        // The layout container follows the flat Question elements inside the page,
                        // and it receives the multiple-document flag and the still-rootless
                        // document.
                        page.Add(CreateXtfLayoutContainer(pg, xtfDoc, multipleDocuments));
                    }

                    // Page conditions come after the questions and layout, in the same active,
                    // visible and editable order as for questions.
                    AddConditionsNode(page, pg.ActiveConditions);
                    AddConditionsNode(page, pg.VisibleConditions, "VisibleConditions");
                    AddConditionsNode(page, pg.EditableConditions, "EditableConditions");

                    // Repeat settings are written only for repeated pages. RepeatTitle is always
                    // written for them.
                    if (pg.IsRepeated)
                    {
                        // Repeat conditions are written only for repeated pages. Adding them
                        // before the Repeated attribute does not change where that attribute
                        // appears, since attributes go in the start tag.
                        AddConditionsNode(page, pg.RepeatConditions, "RepeatConditions");

                        page.Add(new XAttribute("Repeated", "True"));
                        // RepeatTitle is written even when empty. The repeat counts are kept as
                        // strings and left out when null or empty.
                        page.Add(new XAttribute("RepeatTitle", pg.RepeatTitle));

                        if (!string.IsNullOrEmpty(pg.MaximumRepeats))
                        {
                            page.Add(new XAttribute("Maximum", pg.MaximumRepeats));
                        }

                        if (!string.IsNullOrEmpty(pg.MinimumRepeats))
                        {
                            page.Add(new XAttribute("Minimum", pg.MinimumRepeats));
                        }

                        if (!string.IsNullOrEmpty(pg.RepeatName))
                        {
                            page.Add(new XAttribute("RepeatName", pg.RepeatName));
                        }

                        if (pg.CreateMinimumRepeats)
                        {
                            // CreateMinimum and AllowSorting are written only as "True".
                            page.Add(new XAttribute("CreateMinimum", "True"));
                        }
                        if (pg.AllowSorting)
                        {
                            page.Add(new XAttribute("AllowSorting", "True"));
                        }
                        // A repeat driven by a datasource question leaves out ShowFillDown, and
                        // IsEditableDrivenRepeat is written only when false.
                        if (pg.DatasourceQuestionDefaultGuid != Guid.Empty)
                        {
                            // Example: a repeat driven by a datasource question with editing
                            // allowed writes only DatasourceQuestionDefaultGuid. With editing off,
                            // it also writes IsEditableDrivenRepeat "False".
                            page.Add(new XAttribute("DatasourceQuestionDefaultGuid", pg.DatasourceQuestionDefaultGuid.ToString()));

                            if (!pg.IsEditableDrivenRepeat)
                            {
                                page.Add(new XAttribute("IsEditableDrivenRepeat", "False"));
                            }
                        }
                        else if (pg.ShowFillDownButton)
                        {
                            page.Add(new XAttribute("ShowFillDown", "True"));
                        }

                        // A repeat source page writes RepeatSource and never writes its repeat
                        // placeholders.
                        if (pg.IsDocumentRepeatSource)
                        {
                            page.Add(new XAttribute("RepeatSource", "1"));
                        }

                        else if (pg.RepeatPlaceholders.Count > 0)
                        {
                            // Repeat placeholders are written only when the page is not a repeat
                            // source and has at least one.
                            CreateRepeatPlaceholders(page, pg.RepeatPlaceholders);
                        }
                    }

                    // The page is added to WizardInfo after its questions, layout, conditions and
                    // repeat settings are complete.
                    templateInfo.Add(page);
                }

                // WizardInfo is added even for a project with no pages, as an empty element.
                templateData.Add(templateInfo);

                // MetadataInfo
                if (source.MetadataElements != null && source.MetadataElements.Count > 0)
                {
                    templateInfo = new XElement("MetadataInfo");
                    foreach (Cybevex.Model.MetadataElement elem in source.MetadataElements)
                    {
                        var outputFile = new XElement("MetadataElement");
                        outputFile.Add(new XAttribute("MetadataGuid", elem.MetadataGuid.ToString()));
                        outputFile.Add(new XAttribute("MetadataName", elem.Name));
                        outputFile.Add(new XAttribute("MetadataTypeId", elem.ElementTypeId.ToString()));
                        // Each metadata element writes all five attributes, including the fixed
                        // text and the answer Guid, whether or not they are set.
                        outputFile.Add(new XAttribute("MetadataText", elem.FixedValue));
                        outputFile.Add(new XAttribute("MetadataAnswerGuid", elem.AnswerGuid.ToString()));
                        templateInfo.Add(outputFile);
                    }

                    templateData.Add(templateInfo);
                }

                // CompletionInfo is added for every project, even when every setting in it is at
                // its default.
                templateInfo = new XElement("CompletionInfo");
                // Completion texts are compared with the current resource strings. A value equal
                // to the resource in the running language is left out, so a loader takes it from
                // the resources again.
                if (source.FinishTitle != Strings.DefaultFinishTitle)
                {
                    templateInfo.Add(new XElement("FinishTitle", source.FinishTitle));
                }
                if (!source.FinishPageVisible)
                {
                    // Completion flags are written as the numbers 0 and 1, not as "True" or
                    // "False".
                    templateInfo.Add(new XElement("FinishPageVisible", 0));
                }
                if (source.GenerateButtonText != Strings.FormDefaultGenerateButtonText)
                {
                    templateInfo.Add(new XElement("GenerateButtonText", source.GenerateButtonText));
                }

                // With no documents the defaults come from the form resource strings, and
                // otherwise from the document-generation ones. Which default is used depends on
                // the document count at save time.
                if (source.Documents.Count == 0)
                {
                    // Use form specific text for generating and download pages
                    if (source.GeneratingText != Strings.FormDefaultGeneratingText)
                    {
                        templateInfo.Add(new XElement("GeneratingText", source.GeneratingText));
                    }
                    if (source.DownloadPageTitle != Strings.FormDefaultDownloadPageTitle)
                    {
                        templateInfo.Add(new XElement("DownloadPageTitle", source.DownloadPageTitle));
                    }
                }
                else
                {
                    // Use document generation for generating and download pages
                    if (source.GeneratingText != Strings.DefaultGeneratingText)
                    {
                        // Example: a project with one document whose GeneratingText equals
                        // Strings.DefaultGeneratingText writes nothing. If it is saved again after
                        // its documents are removed, the same text is compared with
                        // Strings.FormDefaultGeneratingText instead and may be written.
                        templateInfo.Add(new XElement("GeneratingText", source.GeneratingText));
                    }
                    if (source.DownloadPageTitle != Strings.DefaultDownloadPageTitle)
                    {
                        templateInfo.Add(new XElement("DownloadPageTitle", source.DownloadPageTitle));
                    }
                }

                if (!source.AllowDocumentDownload)
                {
                    templateInfo.Add(new XElement("AllowDocumentDownload", 0));
                }

                // The redirect messages are written only when RedirectToHome is on.
                if (source.RedirectToHome)
                {
                    // The redirect flag is written as 1, and the messages are compared with their
                    // resource strings only inside this block.
                    templateInfo.Add(new XElement("RedirectToHome", 1));
                    if (source.OnlineRedirectMessage != Strings.DefaultOnlineRedirectMessage)
                    {
                        templateInfo.Add(new XElement("OnlineRedirectMessage", source.OnlineRedirectMessage));
                    }

                    // The offline message is compared with Strings.FormQueueMessage, whatever the
                    // document count.
                    if (source.OfflineRedirectMessage != Strings.FormQueueMessage)
                    {
                        templateInfo.Add(new XElement("OfflineRedirectMessage", source.OfflineRedirectMessage));
                    }
                }

                if (source.InvalidProjectText != Strings.DefaultInvalidProjectText)
                {
                    templateInfo.Add(new XElement("InvalidProjectText", source.InvalidProjectText));
                }

                if (source.GenerateButtonLocation != GenerateButtonLocation.BottomMiddle_Default)
                {
                    // Written as the enum member name through ToString, not as an integer.
                    templateInfo.Add(new XElement("GenerateButtonLocation", source.GenerateButtonLocation.ToString()));
                }

                if (source.LiveRefresh)
                {
                    // Project-level live refresh is written as elements rather than attributes,
                    // with the period only when refresh is on.
                    templateInfo.Add(new XElement("LiveRefresh", "True"));
                    templateInfo.Add(new XElement("RefreshPeriod", source.RefreshPeriod.ToString()));
                }

                // "ALL" is the default for DownloadableDocuments and is left out.
                if (source.DownloadableDocuments != "ALL")
                {
                    templateInfo.Add(new XElement("DownloadableDocuments", source.DownloadableDocuments));
                }

                // Finish page conditions become part of CompletionInfo, after all of its other
                // values.
                AddConditionsNode(templateInfo, source.FinishPageConditions);

                templateData.Add(templateInfo);
                // end completion

                CreateActions(templateData, source.Actions);

                // Available inputs and outputs are written only for ReusableContent and
                // DocumentFragment projects, and only when the list is non-empty.
                if (source.TypeId == ProjectType.FragmentPage || source.TypeId == ProjectType.FragmentPortion)
                {
                    // The project types tested are FragmentPage and FragmentPortion. Any other
                    // TypeId writes neither list, even when it is non-empty.
                    if (source.AvailableInputs.Count > 0)
                    {
                        templateInfo = new XElement("AvailableInputs");
                        foreach (AvailableInput input in source.AvailableInputs)
                        {
                            var inputItem = new XElement("Input");
                            // The input's Description is written under the attribute name Name,
                            // and its routing element type under Id.
                            inputItem.Add(new XAttribute("Name", input.Description));
                            inputItem.Add(new XAttribute("Id", input.RoutingElementTypeId.ToString()));
                            if (!string.IsNullOrEmpty(input.DefaultValue))
                            {
                                inputItem.Add(new XAttribute("DefaultValue", input.DefaultValue));
                            }

                            templateInfo.Add(inputItem);
                        }

                        templateData.Add(templateInfo);
                    }

                    if (source.AvailableOutputs.Count > 0)
                    {
                        templateInfo = new XElement("AvailableOutputs");
                        foreach (AvailableOutput output in source.AvailableOutputs)
                        {
                            var outputItem = new XElement("Output");
                            outputItem.Add(new XAttribute("Name", output.Name));
                            // Each output writes its name, Guid and integer source type. Question,
                            // answer, field and fixed-value references follow only when set.
                            outputItem.Add(new XAttribute("OutputGuid", output.RoutingOptionGuid.ToString()));
                            outputItem.Add(new XAttribute("OutputSourceTypeId", (int)output.SourceType));

                            if (output.QuestionGuid != Guid.Empty)
                            {
                                outputItem.Add(new XAttribute("OutputQuestionGuid", output.QuestionGuid.ToString()));
                            }

                            if (output.AnswerGuid != Guid.Empty)
                            {
                                outputItem.Add(new XAttribute("OutputAnswerGuid", output.AnswerGuid.ToString()));
                            }

                            if (!string.IsNullOrEmpty(output.FieldName))
                            {
                                outputItem.Add(new XAttribute("OutputFieldName", output.FieldName));
                            }

                            if (!string.IsNullOrEmpty(output.FixedValue))
                            {
                                outputItem.Add(new XAttribute("OutputFixedValue", output.FixedValue));
                            }

                            templateInfo.Add(outputItem);
                        }

                        templateData.Add(templateInfo);
                    }
                }

                // A Workflow element is written only when the states list is non-null. Parallel
                // sections follow the states.
                if (source.Workflow != null && source.Workflow.States != null)
                {
                    // Each state becomes a node through CreateStateNode, followed by one node per
                    // parallel section, in list order.
                    templateInfo = new XElement("Workflow");

                    foreach (WorkflowState state in source.Workflow.States)
                    {
                        templateInfo.Add(CreateStateNode(state));
                    }

                    foreach (Workflow workflow in source.Workflow.ParallelSections)
                    {
                        templateInfo.Add(CreateParallelNode(workflow));
                    }

                    templateData.Add(templateInfo);
                }

                // ProtectedFields and BinaryInfo are always written, even when empty.
                templateInfo = new XElement("ProtectedFields");
                // ProtectedFields is added even when the helper writes nothing into it.
                CreateProtectedFields(templateInfo, source.ProtectedFields);
                templateData.Add(templateInfo);

                templateInfo = new XElement("BinaryInfo");
                // Each document writes its metadata, conditions and placeholders only. No file
                // content is written here.
                foreach (DocumentTemplate document in source.Documents)
                {
                    // One TemplateBinary element per document, in list order. Name, format, file
                    // name, rename flag and colour are written for each, with the enums as
                    // integers.
                    XElement resource = new XElement("TemplateBinary");
                    resource.Add(new XAttribute("DocumentGuid", document.DocumentGuid));
                    resource.Add(new XAttribute("DocumentName", document.Name));
                    resource.Add(new XAttribute("FormatType", ((int)document.FormatType).ToString()));
                    resource.Add(new XAttribute("FileName", document.FileName));
                    resource.Add(new XAttribute("AllowNameChange", document.AllowNameChange.ToString()));
                    resource.Add(new XAttribute("Colour", ((int)document.Colour).ToString()));
                    AddConditionsNode(resource, document.Conditions);
                    if (document.HasPlaceholders)
                    {
                        // Document placeholders go through the same helper as answer placeholders,
                        // with the same document flag and project.
                        AddPlaceholderNode(resource, document.Placeholders, multipleDocuments, source);
                    }
                    templateInfo.Add(resource);
                }

                templateData.Add(templateInfo);
                #endregion

                // Translations are attached after the whole tree is built, because they are found
                // by searching the finished tree for the element whose Guid or ID matches. Each
                // match gets a "Trans" child whose attributes are the translated property names. A
                // translation whose target was never written, or whose Description is not listed
                // below, is skipped without output.
                for (int index = 0; index < source.LanguageTranslations.Count; index++)
                {
                    // Translations are processed in list order. Two translations for the same
                    // target each add their own Trans child, and neither replaces the other.
                    LanguageTranslation trans = source.LanguageTranslations[index];
                    // Cleared on each pass so that a translation whose target is not found cannot
                    // reuse the previous iteration's match.
                    bookmarkData = null;

                    switch (trans.Description)
                    {
                        case "BookmarkGroup":
                            // Matches compare against Guid.ToString(), so they rely on every Guid
                            // attribute above being written with the default "D" format. A
                            // BookmarkGroup, Question or Answer written in another format would no
                            // longer receive its translations.
                            bookmarkData = templateData.Descendants().FirstOrDefault(x => x.Name == "BookmarkGroup" && x.Attribute("Guid").Value == trans.ControlGuid.ToString());
                            break;
                        case "Question":
                            // Each lookup walks the whole tree from the root and takes the first
                            // match in document order, so a project with many translations repeats
                            // that walk for every one of them.
                            bookmarkData = templateData.Descendants().FirstOrDefault(x => x.Name == "Question" && x.Attribute("Guid").Value == trans.ControlGuid.ToString());
                            break;
                        case "Rule":
                            // Rules are matched on their "ID" attribute, not on "Guid". The same
                            // lookup finds both question-level and answer-level Rule elements, and
                            // the first match in document order wins.
                            bookmarkData = templateData.Descendants().FirstOrDefault(x => x.Name == "Rule" && x.Attribute("ID").Value == trans.ControlGuid.ToString());
                            break;
                        case "Answer":
                            bookmarkData = templateData.Descendants().FirstOrDefault(x => x.Name == "Answer" && x.Attribute("Guid").Value == trans.ControlGuid.ToString());
                            break;
                        case "Section":
                            // This method does not write Section, Column or TabPage elements
                            // itself, so these lookups can only match elements produced by the
                            // helper methods.
                            bookmarkData = templateData.Descendants().FirstOrDefault(x => x.Name == "Section" && x.Attribute("Guid").Value == trans.ControlGuid.ToString());
                            break;
                        case "Column":
                            bookmarkData = templateData.Descendants().FirstOrDefault(x => x.Name == "Column" && x.Attribute("Guid").Value == trans.ControlGuid.ToString());
                            break;
                        case "TabPage":
                            bookmarkData = templateData.Descendants().FirstOrDefault(x => x.Name == "TabPage" && x.Attribute("Guid").Value == trans.ControlGuid.ToString());
                            break;
                        case "State":
                            // States are matched on their ID attribute rather than a Guid
                            // attribute, compared with the text of ControlGuid.
                            bookmarkData = templateData.Descendants().FirstOrDefault(x => x.Name == "State" && x.Attribute("ID").Value == trans.ControlGuid.ToString());
                            break;
                        case "Transition":
                            // A Transition is found inside the State whose ID equals ParentGuid,
                            // and is then matched by its StateId attribute. When either is gone,
                            // the translation is skipped like any other without a target.
                            bookmarkData = templateData.Descendants().FirstOrDefault(x => x.Name == "State" && x.Attribute("ID").Value == trans.ParentGuid.ToString())?.Descendants().FirstOrDefault(x => x.Name == "Transition" && x.Attribute("StateId").Value == trans.ControlGuid.ToString());
                            break;
                        case "EscalationInput":
                            // EscalationInput and ActionInput elements are likewise not written
                            // directly here, and each is matched on its own Guid attribute.
                            bookmarkData = templateData.Descendants().FirstOrDefault(x => x.Name == "EscalationInput" && x.Attribute("EscalationInputGuid").Value == trans.ControlGuid.ToString());
                            break;
                        case "ActionInput":
                            bookmarkData = templateData.Descendants().FirstOrDefault(x => x.Name == "ActionInput" && x.Attribute("ActionInputGuid").Value == trans.ControlGuid.ToString());
                            break;
                        case "CompletionInfo":
                            // CompletionInfo and HeaderInfo occur once each, so their translations
                            // ignore ControlGuid.
                            bookmarkData = templateData.Descendants().FirstOrDefault(x => x.Name == "CompletionInfo");
                            break;
                        case "HeaderInfo":
                            bookmarkData = templateData.Descendants().FirstOrDefault(x => x.Name == "HeaderInfo");
                            break;
                        default:
                            break;
                    }

                    if (bookmarkData != null)
                    {
                        var transRoot = new XElement("Trans");
                        // Lang is the first attribute. A Translations key of "Lang" would
                        // duplicate it, and XElement throws on a duplicate attribute, ending the
                        // save.
                        transRoot.Add(new XAttribute("Lang", trans.Lang));
                        foreach (var key in trans.Translations.Keys)
                        {
                            // Each key of Translations becomes an attribute name. A key that is
                            // not a valid XML name throws, and the save fails with it.
                            transRoot.Add(new XAttribute(key, trans.Translations[key]));
                        }
                        // The Trans element is added as the last child of its target, after
                        // everything written for that target above.
                        bookmarkData.Add(transRoot);
                    }
                }

                // The root element is attached to the document only here, after every section has
                // been built. If any step above throws, the exception reaches the caller and no
                // document is returned.
                xtfDoc.Add(templateData);
            }
            catch (Exception)
            {
                // Rethrows the same exception with its original stack trace, so the caller sees
                // exactly what would have escaped without the block.
                throw;
            }

            // Reached only when every step succeeded, with the root attached and all translations
            // in place.
            return xtfDoc;
        }
    }
}
