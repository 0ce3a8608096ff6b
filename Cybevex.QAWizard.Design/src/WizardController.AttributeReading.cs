/*
 * Copies the attributes of one XML element onto a model object that already exists, one attribute
 * at a time, while WizardController loads a project definition. The attribute's local name selects
 * a switch case. Inside that case, a chain of runtime type tests on projectObject selects the
 * property that receives the value, converted from text to a guid, number, enum, boolean or list
 * as that property needs. Besides setting properties, the code appends to collections the objects
 * already hold, such as translation entries and recurrence days. Outside edit mode it also loads a
 * whole separate fragment wizard through the data service, setting m_Wizard aside while it does
 * so. Attributes are applied in document order, so several cases depend on what an earlier
 * attribute already wrote to the same object.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Cybevex.Model;
using Cybevex.Common;
using System.Globalization;
using Cybevex.Common.Extensions;
using Microsoft.Practices.ServiceLocation;



namespace Cybevex.QAWizard.Design
{
    public partial class WizardController
    {
        /// <summary>
        /// Copies every attribute of xmlNode onto projectObject. The attribute's local name picks
        /// the case, and the runtime type of projectObject picks the property. A name or type with
        /// no match is ignored without error. parent is read only for "FieldName" on answers, where
        /// it must be the owning Question. Guid, number and enum conversions throw on malformed
        /// text unless a case checks the value first.
        /// </summary>
        private void ExtractAttributes(XElement xmlNode, object projectObject, object parent)
        {

            // Attributes are visited in document order. Where two attributes write the same
            // property (ConstantValue and ParentType, SaveToAnswerFile and SaveToAnswerFileBy,
            // DueDateQR and DueAfter, InitiateType and ExpireDateQR), the one written later in the
            // node wins.
            for (XAttribute attribute = xmlNode.FirstAttribute; attribute != null; attribute = attribute.NextAttribute)
            {
                // These are reset for every attribute, so no value carries over from one attribute
                // to the next.
                var hideValueText = (string)null;
                // Only the SaveToAnswerFile case reads this local, and that case assigns it before
                // using it, so its false start value never reaches a model object.
                var saveToAnswerFile = false;

                // Local names are compared ordinally and with case, and the namespace is ignored.
                // "Id" and "ID" therefore reach different cases below, "name" in lower case
                // matches nothing, and a prefixed attribute such as p:Name is handled exactly like
                // Name. An attribute whose name has no case falls through the switch with no
                // effect, so unknown attributes never stop the load.
                switch (attribute.Name.LocalName)
                {
                    // An empty guid on a Page generates a fresh one. For every other type, an
                    // empty or malformed value throws from the Guid constructor.
                    case "Guid":
                        // The type tests run in order, and the first match breaks out. An object
                        // that passes more than one test only gets the property of the first. Only
                        // the Page branch allows empty text. Every other branch hands the text
                        // straight to the Guid constructor, which accepts forms such as 32 hex
                        // digits with or without hyphens or braces and throws FormatException on
                        // anything else.
                        if (projectObject is Page)
                        {
                            // XAttribute.Value is never null, so only an empty value takes this
                            // branch. Guid="" on a Page produces a new random guid on every load,
                            // so such a page gets a different identity each time the same XML is
                            // read.
                            if (string.IsNullOrEmpty(attribute.Value))
                            {
                                ((Page)projectObject).PageGuid = Guid.NewGuid();
                                break;
                            }

                            ((Page)projectObject).PageGuid = new Guid(attribute.Value);
                            break;
                        }

                        if (projectObject is Question)
                        {
                            ((Question)projectObject).QuestionGuid = new Guid(attribute.Value);
                            break;
                        }

                        if (projectObject is Answer)
                        {
                            ((Answer)projectObject).AnswerGuid = new Guid(attribute.Value);
                            break;
                        }

                        if (projectObject is Section)
                        {
                            ((Section)projectObject).SectionGuid = new Guid(attribute.Value);
                            break;
                        }

                        if (projectObject is Column)
                        {
                            ((Column)projectObject).ColumnGuid = new Guid(attribute.Value);
                            break;
                        }

                        if (projectObject is TabGroup)
                        {
                            ((TabGroup)projectObject).TabGroupGuid = new Guid(attribute.Value);
                            break;
                        }

                        if (projectObject is TabPage)
                        {
                            ((TabPage)projectObject).TabPageGuid = new Guid(attribute.Value);
                            break;
                        }

                        if (projectObject is ResponseMetadataField)
                        {
                            ((ResponseMetadataField)projectObject).ResponseMetadataFieldGuid = new Guid(attribute.Value);
                            break;
                        }

                        // Every other type ignores a Guid attribute, LanguageTranslation among
                        // them. Translations take their control and parent guids from the
                        // Trans_Guid case.
                        break;

                    case "Name":
                        // What a Name attribute writes depends on the object. Most types store it
                        // as Name, a LanguageTranslation adds a translation entry, a
                        // RoutingElementType stores it as Description, and a
                        // List<PlaceholderReference> appends a new reference. One attribute name
                        // therefore feeds several unrelated places.
                        if (projectObject is Page)
                        {
                            ((Page)projectObject).Name = attribute.Value;
                            break;
                        }

                        if (projectObject is Answer)
                        {
                            ((Answer)projectObject).Name = attribute.Value;
                            break;
                        }

                        // Translatable text is stored under the attribute's own name. For example,
                        // Name="Hello" adds the key "Name" with the value "Hello".
                        if (projectObject is LanguageTranslation)
                        {
                            ((LanguageTranslation)projectObject).Translations.Add(attribute.Name.LocalName, attribute.Value);
                            break;
                        }

                        if (projectObject is Placeholder)
                        {
                            ((Placeholder)projectObject).Name = attribute.Value;
                            break;
                        }

                        if (projectObject is DisplayField)
                        {
                            ((DisplayField)projectObject).Name = attribute.Value;
                            break;
                        }

                        if (projectObject is SortField)
                        {
                            ((SortField)projectObject).Name = attribute.Value;
                            break;
                        }

                        if (projectObject is Series)
                        {
                            ((Series)projectObject).Name = attribute.Value;
                            break;
                        }

                        if (projectObject is Escalation)
                        {
                            ((Escalation)projectObject).Name = attribute.Value;
                            break;
                        }

                        if (projectObject is FragmentReference)
                        {
                            ((FragmentReference)projectObject).Name = attribute.Value;
                            break;
                        }

                        if (projectObject is Action)
                        {
                            ((Action)projectObject).Name = attribute.Value;
                            break;
                        }

                        // From here on the branches are chained with else-if. Exactly one matching
                        // type is written, and the break below covers all of them.
                        if (projectObject is WorkflowState)
                        {
                            ((WorkflowState)projectObject).Name = attribute.Value;
                        }
                        else
                        if (projectObject is List<PlaceholderReference>)
                        {
                            // The placeholder type comes from the node's own TypeId attribute,
                            // found by lookup, so it works whether TypeId sits before or after
                            // Name. Without TypeId the type is Data. The "TypeId" case does not
                            // handle lists, so this is the only place it reaches a reference.
                            var type = PlaceholderType.Bookmark;
                            // The fallback assigned above is Bookmark. TypeId text is turned into
                            // an integer and cast to PlaceholderType, and C# never checks such a
                            // cast, so a number with no matching member is stored as it is. Each
                            // Name attribute appends one reference, and nothing in this method
                            // clears the list first, so processing the same node into the same
                            // list twice yields two references.
                            if (xmlNode.Attribute("TypeId") != null)
                            {
                                type = (PlaceholderType)Functions.FastStringToInt(xmlNode.Attribute("TypeId").Value);
                            }

                            var reference = new PlaceholderReference { Name = attribute.Value, Type = type };

                            (projectObject as List<PlaceholderReference>).Add(reference);
                        }
                        else
                        if (projectObject is RoutingElementType)
                        {
                            ((RoutingElementType)projectObject).Description = attribute.Value;
                        }
                        else
                        if (projectObject is AvailableOutput)
                        {
                            ((AvailableOutput)projectObject).Name = attribute.Value;
                        }
                        else
                        if (projectObject is Workflow)
                        {
                            ((Workflow)projectObject).Name = attribute.Value;
                        }
                        else
                        if (projectObject is ProtectedField)
                        {
                            ((ProtectedField)projectObject).Name = attribute.Value;
                        }
                        break;

                    // Question is tested first and breaks. A LanguageTranslation keeps the text as
                    // an entry keyed "Text". Every other type ignores Text.
                    case "Text":
                        if (projectObject is Question)
                        {
                            ((Question)projectObject).Text = attribute.Value;
                            break;
                        }

                        if (projectObject is LanguageTranslation)
                        {
                            ((LanguageTranslation)projectObject).Translations.Add(attribute.Name.LocalName, attribute.Value);
                        }

                        break;

                    // This attribute means two different things. On a Placeholder it is an integer
                    // placeholder type. On an Action or an Escalation it is a routing type guid
                    // written into the object's existing Type member, which is read here and never
                    // created, so Type must already be set. A List<PlaceholderReference> never
                    // reaches this case's branches; its TypeId is read by lookup in the Name case.
                    case "TypeId":
                        if (projectObject is Placeholder)
                        {
                            ((Placeholder)projectObject).PlaceholderType = (PlaceholderType)Functions.FastStringToInt(attribute.Value);
                        }
                        else
                        if (projectObject is Action)
                        {
                            ((Action)projectObject).Type.RoutingTypeId = new Guid(attribute.Value);
                        }
                        else
                        if (projectObject is Escalation)
                        {
                            ((Escalation)projectObject).Type.RoutingTypeId = new Guid(attribute.Value);
                        }

                        break;

                    // The integer from FastStringToInt is cast to ValidationType with no check
                    // that a member has that value. Casting an int to an enum never fails in C#,
                    // so an undefined number is stored as it is. The same holds for every
                    // integer-to-enum cast in this method.
                    case "ValidationType":
                        if (projectObject is UserPromptQuestion)
                        {
                            ((UserPromptQuestion)projectObject).ValidationType = (ValidationType)Functions.FastStringToInt(attribute.Value);
                        }

                        break;

                    // Every Question subtype takes this flag. GeneralFunctions.ToBool decides
                    // which texts count as true, whereas the HideValue case below uses its own
                    // fixed list of characters.
                    case "AllowComments":
                        if (projectObject is Question)
                        {
                            ((Question)projectObject).AllowComments = GeneralFunctions.ToBool(attribute.Value);
                        }

                        break;

                    // Question, Column and StateTransition hold help text directly, and each
                    // breaks after writing. A LanguageTranslation stores it as an entry keyed
                    // "HelpText". Every other type reaches the final break with nothing written.
                    case "HelpText":
                        if (projectObject is Question)
                        {
                            ((Question)projectObject).HelpText = attribute.Value;
                            break;
                        }

                        if (projectObject is Column)
                        {
                            ((Column)projectObject).HelpText = attribute.Value;
                            break;
                        }

                        if (projectObject is StateTransition)
                        {
                            ((StateTransition)projectObject).HelpText = attribute.Value;
                            break;
                        }

                        if (projectObject is LanguageTranslation)
                        {
                            ((LanguageTranslation)projectObject).Translations.Add(attribute.Name.LocalName, attribute.Value);
                            break;
                        }

                        break;

                    // Both targets write into their ImageSettings object, which is read here and
                    // never created, so it must already exist on the ContentItem or Answer. Every
                    // ImageSettings write further down relies on the same thing.
                    case "AlternativeText":
                        if (projectObject is ContentItem)
                        {
                            ((ContentItem)projectObject).ImageSettings.AlternativeText = attribute.Value;
                            break;
                        }

                        if (projectObject is Answer)
                        {
                            ((Answer)projectObject).ImageSettings.AlternativeText = attribute.Value;
                        }

                        break;

                    // The name reads like a flag, but the value is converted as an integer and
                    // cast to MandatoryType. The XML must therefore carry the enum's number, not a
                    // boolean word.
                    case "Mandatory":
                        if (projectObject is Question)
                        {
                            ((Question)projectObject).Mandatory = (MandatoryType)Functions.FastStringToInt(attribute.Value);
                        }

                        break;

                    case "DisplayType":
                        // After the cast, a ButtonQuestion whose display type came out as
                        // MultiChoice is switched to TileButton. Any other value, and any other
                        // Question subtype, keeps the number from the XML. A TabGroup casts the
                        // same number to its own TabGroupDisplayType, so equal numbers can select
                        // different members on the two types.
                        if (projectObject is Question)
                        {
                            ((Question)projectObject).DisplayType = (QuestionDisplayType)Functions.FastStringToInt(attribute.Value);

                            // A ButtonQuestion never keeps Default as its display type; Default is
                            // promoted to Double.
                            if (projectObject is ButtonQuestion && ((Question)projectObject).DisplayType == QuestionDisplayType.MultiChoice)

                                ((Question)projectObject).DisplayType = QuestionDisplayType.TileButton;
                        }
                        else
                        if (projectObject is TabGroup)
                        {
                            ((TabGroup)projectObject).DisplayType = (Cybevex.Model.TabGroupDisplayType)Functions.FastStringToInt(attribute.Value);
                        }

                        break;

                    // Like DisplayType, the number is cast unchecked, here to SelectionType. Only
                    // Question subtypes take it.
                    case "SelectionType":
                        if (projectObject is Question)
                        {
                            ((Question)projectObject).SelectionType = (SelectionType)Functions.FastStringToInt(attribute.Value);
                        }

                        break;

                    // A Question stores the flag as Visibility, a chart Legend as IsVisible.
                    // Question is tested first and breaks, so the Legend test only runs for
                    // objects that are not questions.
                    case "Visibility":
                        if (projectObject is Question)
                        {
                            ((Question)projectObject).Visibility = GeneralFunctions.ToBool(attribute.Value);
                            break;
                        }

                        if (projectObject is Legend)
                        {
                            ((Legend)projectObject).IsVisible = GeneralFunctions.ToBool(attribute.Value);
                        }

                        break;


                    // Every Question can name a repeat parent. Unlike ParentQuestionGuid below,
                    // empty text is not skipped here: RepeatParentGuid="" throws FormatException.
                    case "RepeatParentGuid":
                        if (projectObject is Question)
                        {
                            ((Question)projectObject).RepeatParent = new Guid(attribute.Value);
                        }

                        break;

                    // This answer guid and the field name below apply only to
                    // ContentLibraryQuestion, although RepeatParentGuid applies to every question.
                    // On a plain Question both attributes are ignored.
                    case "RepeatParentAnswerGuid":
                        if (projectObject is ContentLibraryQuestion)
                        {
                            ((ContentLibraryQuestion)projectObject).RepeatParentAnswer = new Guid(attribute.Value);
                        }

                        break;

                    case "RepeatParentFieldName":
                        if (projectObject is ContentLibraryQuestion)
                        {
                            ((ContentLibraryQuestion)projectObject).RepeatParentField = attribute.Value;
                        }

                        break;

                    // A constant value clears every parent reference and switches the filter to
                    // Constant. ParentType, ParentQuestionGuid or ParentFieldName attributes that
                    // come later in the node can still overwrite these.
                    case "ConstantValue":
                        // Example of the order rule: with ParentFieldName="Total" followed by
                        // ConstantValue="5", the field name is cleared to an empty string and the
                        // filter ends as Constant with "5". With the two attributes swapped, the
                        // filter is Constant with "5" and still keeps ParentFieldName "Total". The
                        // field name is reset to "", not null.
                        if (projectObject is Filter)
                        {
                            ((Filter)projectObject).ParentItemGuid = Guid.Empty;
                            ((Filter)projectObject).ParentAttributeGuid = Guid.Empty;
                            ((Filter)projectObject).ParentFieldName = "";
                            ((Filter)projectObject).IsAggregate = false;
                            ((Filter)projectObject).ParentType = FilterParentType.Constant;
                            ((Filter)projectObject).ConstantValue = attribute.Value;
                        }

                        break;



                    // Empty values are skipped so the filter keeps its current guid instead of
                    // failing to parse.
                    case "ParentQuestionGuid":
                        // The question guid is stored as ParentItemGuid. Only empty text is
                        // skipped; any other text that is not a guid still throws FormatException.
                        if (projectObject is Filter && !string.IsNullOrEmpty(attribute.Value))
                        {
                            ((Filter)projectObject).ParentItemGuid = new Guid(attribute.Value);
                        }
                        break;

                    // The answer guid is stored as ParentAttributeGuid, the same field that
                    // ConstantValue clears, so document order decides which of the two stands.
                    case "ParentAnswerGuid":
                        if (projectObject is Filter && !string.IsNullOrEmpty(attribute.Value))
                        {
                            ((Filter)projectObject).ParentAttributeGuid = new Guid(attribute.Value);
                        }
                        break;

                    // Unlike the two guid cases above, an empty value is written.
                    // ParentFieldName="" therefore overwrites an earlier name with an empty
                    // string.
                    case "ParentFieldName":
                        if (projectObject is Filter)
                        {
                            ((Filter)projectObject).ParentFieldName = attribute.Value;
                        }
                        break;

                    // The aggregate flag is written as read. ConstantValue sets it back to false
                    // only if ConstantValue comes later in the node.
                    case "IsAggregate":
                        if (projectObject is Filter)
                        {
                            ((Filter)projectObject).IsAggregate = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    // The child side of the filter is stored as FieldName, separate from
                    // ParentFieldName. The attribute name and the property name differ here.
                    case "ChildField":
                        if (projectObject is Filter)
                        {
                            ((Filter)projectObject).FieldName = attribute.Value;
                        }
                        break;

                    // A Filter only takes an unsigned integer. Non-numeric text on a Filter fails
                    // the second check as well and is ignored. A ValidationRule is parsed without
                    // that check.
                    case "ComparisonType":
                        // A ValidationRule has no IsUInt check in front of it, so its text goes to
                        // FastStringToInt whatever it holds, and the result is cast to
                        // ComparisonType unchecked.
                        if (projectObject is Filter && Functions.IsUInt(attribute.Value))
                        {
                            ((Filter)projectObject).ComparisonType = (ComparisonType)Functions.FastStringToInt(attribute.Value);
                        }
                        else

                        if (projectObject is ValidationRule)
                        {
                            ((ValidationRule)projectObject).ComparisonType = (ComparisonType)Functions.FastStringToInt(attribute.Value);
                        }

                        break;

                    // The attribute is named DataServiceGuid but fills DataSourceGuid. Here and in
                    // the next five datasource cases, empty text is skipped, so an empty attribute
                    // keeps the value the object already holds and never clears it.
                    case "DataServiceGuid":
                        if (projectObject is DatasourceQuestion && !string.IsNullOrEmpty(attribute.Value))
                        {
                            ((DatasourceQuestion)projectObject).DataSourceGuid = new Guid(attribute.Value);
                        }
                        break;

                    case "DataObjectGuid":
                        if (projectObject is DatasourceQuestion && !string.IsNullOrEmpty(attribute.Value))
                        {
                            ((DatasourceQuestion)projectObject).DataObjectGuid = new Guid(attribute.Value);
                        }
                        break;

                    case "DataObjectTypeGuid":
                        if (projectObject is DatasourceQuestion && !string.IsNullOrEmpty(attribute.Value))
                        {
                            ((DatasourceQuestion)projectObject).DataObjectTypeGuid = new Guid(attribute.Value);
                        }
                        break;

                    case "DataSourceHierarchyGuid":
                        if (projectObject is DatasourceQuestion && !string.IsNullOrEmpty(attribute.Value))
                        {
                            ((DatasourceQuestion)projectObject).DataSourceHierarchyGuid = new Guid(attribute.Value);
                        }
                        break;

                    // An empty XPath is skipped like the guids above, so writing
                    // DataSourceRepeatXPath="" cannot clear an XPath that is already set.
                    case "DataSourceRepeatXPath":
                        if (projectObject is DatasourceQuestion && !string.IsNullOrEmpty(attribute.Value))
                        {
                            ((DatasourceQuestion)projectObject).DataSourceRepeatXPath = attribute.Value;
                        }
                        break;

                    // Empty text is skipped here too. DefaultType="" placed after a non-empty
                    // DefaultValue therefore leaves the Value type that DefaultValue promoted.
                    case "DefaultType":
                        if (projectObject is DatasourceQuestion && !string.IsNullOrEmpty(attribute.Value))
                        {
                            ((DatasourceQuestion)projectObject).DefaultType = (DefaultValueType)Functions.FastStringToInt(attribute.Value);
                        }
                        break;

                    // DisplayField, AnswerDisplayField, ValueField and GroupingField are written
                    // even when empty, unlike the datasource guids and XPath above.
                    case "DisplayField":
                        if (projectObject is DatasourceQuestion)
                        {
                            ((DatasourceQuestion)projectObject).DisplayField = attribute.Value;

                        }
                        break;

                    case "AnswerDisplayField":
                        if (projectObject is DatasourceQuestion)
                        {
                            ((DatasourceQuestion)projectObject).AnswerDisplayField = attribute.Value;

                        }
                        break;

                    case "ValueField":
                        if (projectObject is DatasourceQuestion)
                        {
                            ((DatasourceQuestion)projectObject).ValueField = attribute.Value;

                        }
                        break;

                    case "GroupingField":
                        if (projectObject is DatasourceQuestion)
                        {
                            ((DatasourceQuestion)projectObject).GroupingField = attribute.Value;
                        }
                        break;

                    // For Action, this attribute holds a repeater guid, not a flag.
                    case "RepeatSource":
                        // On DatasourceQuestion, Page and Section this is a boolean. On an Action
                        // the same text is parsed as a guid, so RepeatSource="true" on an Action
                        // throws FormatException.
                        if (projectObject is DatasourceQuestion)
                        {
                            ((DatasourceQuestion)projectObject).IsDocumentRepeatSource = GeneralFunctions.ToBool(attribute.Value);
                        }
                        else
                        if (projectObject is Page)
                        {
                            ((Page)projectObject).IsDocumentRepeatSource = GeneralFunctions.ToBool(attribute.Value);
                        }
                        else
                        if (projectObject is Section)
                        {
                            ((Section)projectObject).IsDocumentRepeatSource = GeneralFunctions.ToBool(attribute.Value);
                        }
                        else
                        if (projectObject is Action)
                        {
                            ((Action)projectObject).RepeaterGuid = new Guid(attribute.Value);
                        }

                        break;

                    // Convert.ToInt32 parses with the current culture and integer styles. "50"
                    // gives 50, "50.0" and "" throw FormatException, and numbers beyond the Int32
                    // range throw OverflowException.
                    case "MaxLength":
                        if (projectObject is UserPromptQuestion)
                        {
                            ((UserPromptQuestion)projectObject).MaxLength = Convert.ToInt32(attribute.Value);
                        }

                        break;

                    // UserPromptQuestion is tested before RichTextQuestion. Each keeps its own
                    // TextRows, parsed the same way as MaxLength.
                    case "TextRows":
                        if (projectObject is UserPromptQuestion)
                        {
                            ((UserPromptQuestion)projectObject).TextRows = Convert.ToInt32(attribute.Value);
                        }
                        else
                        if (projectObject is RichTextQuestion)
                        {
                            ((RichTextQuestion)projectObject).TextRows = Convert.ToInt32(attribute.Value);
                        }

                        break;

                    case "RightAligned":
                        if (projectObject is UserPromptQuestion)
                        {
                            ((UserPromptQuestion)projectObject).IsRightAligned = GeneralFunctions.ToBool(attribute.Value);
                        }

                        break;

                    // Convert.ToByte throws on values outside 0 to 255.
                    case "DecimalPlaces":
                        // For example, "2" stores 2, while "-1" throws OverflowException because a
                        // byte has no negative values. Non-numeric text throws FormatException.
                        if (projectObject is UserPromptQuestion)
                        {
                            ((UserPromptQuestion)projectObject).DecimalPlaces = Convert.ToByte(attribute.Value);
                        }
                        break;

                    // The currency code and the symbol below are stored as separate raw strings.
                    // Nothing here checks that they agree or that the code names a real currency.
                    case "CurrencyCode":
                        if (projectObject is UserPromptQuestion)
                        {
                            ((UserPromptQuestion)projectObject).CurrencyCode = attribute.Value;
                        }
                        break;

                    case "CurrencySymbol":
                        if (projectObject is UserPromptQuestion)
                        {
                            ((UserPromptQuestion)projectObject).CurrencySymbol = attribute.Value;
                        }
                        break;

                    // The positive and negative patterns are kept as plain ints parsed with
                    // Convert.ToInt32. What each number selects is decided by whatever later
                    // formats the currency, not here.
                    case "PositivePattern":
                        if (projectObject is UserPromptQuestion)
                        {
                            ((UserPromptQuestion)projectObject).CurrencyPositivePattern = Convert.ToInt32(attribute.Value);
                        }
                        break;

                    case "NegativePattern":
                        if (projectObject is UserPromptQuestion)
                        {
                            ((UserPromptQuestion)projectObject).CurrencyNegativePattern = Convert.ToInt32(attribute.Value);
                        }
                        break;

                    // Question is tested first and breaks. A LanguageTranslation keeps the
                    // watermark as an entry keyed "Watermark".
                    case "Watermark":
                        if (projectObject is Question)
                        {
                            ((Question)projectObject).Watermark = attribute.Value;
                            break;
                        }

                        if (projectObject is LanguageTranslation)
                        {
                            ((LanguageTranslation)projectObject).Translations.Add(attribute.Name.LocalName, attribute.Value);
                        }

                        break;

                    // Only UserPromptQuestion takes this flag. Other question types, such as
                    // DatasourceQuestion, ignore it.
                    case "WeekdaysOnly":
                        if (projectObject is UserPromptQuestion)
                        {
                            ((UserPromptQuestion)projectObject).WeekdaysOnly = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    case "DataTableRepeatBookmark":
                        // The comma list is split without trimming and empty parts are kept. For
                        // example, "A,,B" yields three Data references, one of them with an empty
                        // name. The existing list is replaced, not extended.
                        if (projectObject is DatasourceQuestion && !string.IsNullOrEmpty(attribute.Value))
                        {
                            ((DatasourceQuestion)projectObject).RepeatPlaceholders = new List<PlaceholderReference>(attribute.Value.Split(new[] { ',' }).Select(bm => new PlaceholderReference { Name = bm, Type = PlaceholderType.Bookmark }));
                        }
                        break;

                    // Upload permission is stored on DatasourceQuestion only.
                    // ContentLibraryQuestion has its own AllowAddToContentLibrary and AllowEdit
                    // flags further down.
                    case "AllowUserUpload":
                        if (projectObject is DatasourceQuestion)
                        {
                            ((DatasourceQuestion)projectObject).AllowUserUpload = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    // The number is cast to ContentType, the same enum that ContentItem's
                    // ContentTypeId uses further down.
                    case "ContentTypeRestriction":
                        if (projectObject is ContentLibraryQuestion)
                        {
                            ((ContentLibraryQuestion)projectObject).ContentTypeRestriction = (ContentType)Functions.FastStringToInt(attribute.Value);
                        }
                        break;

                    // Only Answer keeps FormatString, stored as written, square brackets included.
                    // The FieldName case later inspects those brackets.
                    case "FormatString":
                        if (projectObject is Answer)
                        {
                            ((Answer)projectObject).FormatString = attribute.Value;
                        }
                        break;

                    // Question is tested first, and the promotion check reads back the
                    // DefaultValue property just assigned. AvailableInput and LanguageTranslation
                    // are reached only by objects that are not questions.
                    case "DefaultValue":
                        if (projectObject is Question)
                        {
                            ((Question)projectObject).DefaultValue = attribute.Value;
                            
                            // A non-empty default on a datasource question whose DefaultType is
                            // still None promotes it to Value. A DefaultType attribute that comes
                            // later in the node overrides this.
                            if (!string.IsNullOrEmpty(((Question)projectObject).DefaultValue)
                                && projectObject is DatasourceQuestion
                                && ((DatasourceQuestion)projectObject).DefaultType == DefaultValueType.None)
                                ((DatasourceQuestion)projectObject).DefaultType = DefaultValueType.Value;
                            
                            break;
                        }

                        if (projectObject is AvailableInput)
                        {
                            ((AvailableInput)projectObject).DefaultValue = attribute.Value;
                            break;
                        }

                        if (projectObject is LanguageTranslation)
                        {
                            ((LanguageTranslation)projectObject).Translations.Add(attribute.Name.LocalName, attribute.Value);
                        }

                        break;

                    // GroupLogicQuestion and GroupLogicAnswer both store a question guid, and only
                    // the answer also takes DefaultAnswerReference below. Empty or malformed text
                    // throws FormatException on both.
                    case "DefaultQuestionReference":
                        if (projectObject is GroupLogicQuestion)
                        {
                            ((GroupLogicQuestion)projectObject).DefaultQuestionReference = new Guid(attribute.Value);
                        }
                        else
                        if (projectObject is GroupLogicAnswer)
                        {
                            ((GroupLogicAnswer)projectObject).DefaultQuestionReference = new Guid(attribute.Value);
                        }

                        break;

                    case "DefaultAnswerReference":
                        if (projectObject is GroupLogicAnswer)
                        {
                            ((GroupLogicAnswer)projectObject).DefaultAnswerReference = new Guid(attribute.Value);
                        }

                        break;

                    // Only CustomAnswer takes an output type, and the text must be a valid guid.
                    case "OutputTypeId":
                        if (projectObject is CustomAnswer)
                        {
                            ((CustomAnswer)projectObject).OutputTypeId = new Guid(attribute.Value);
                        }

                        break;

                    case "AllowAddToContentLibrary":
                        if (projectObject is ContentLibraryQuestion)
                        {
                            ((ContentLibraryQuestion)projectObject).AllowAddToContentLibrary = GeneralFunctions.ToBool(attribute.Value);
                        }

                        break;

                    // The folder guid and its display name arrive as two separate attributes and
                    // are stored with no cross-check. RestrictionFolder and RestrictionFolderName
                    // below follow the same pairing.
                    case "ContentFolder":
                        if (projectObject is ContentLibraryQuestion)
                        {
                            ((ContentLibraryQuestion)projectObject).ContentFolder = new System.Guid(attribute.Value);
                        }

                        break;

                    case "ContentFolderName":
                        if (projectObject is ContentLibraryQuestion)
                        {
                            ((ContentLibraryQuestion)projectObject).ContentFolderName = attribute.Value;
                        }

                        break;

                    // Convert.ToInt32 is used here, so non-numeric text throws FormatException
                    // before the cast. BarcodeSubType below stays a plain int, and
                    // BarcodeCodeLocation goes through FastStringToInt instead.
                    case "BarcodeType":
                        if (projectObject is BarcodeQuestion)
                        {
                            ((BarcodeQuestion)projectObject).BarcodeType = (BarcodeType)Convert.ToInt32(attribute.Value);
                        }

                        break;

                    case "AllowEdit":
                        if (projectObject is ContentLibraryQuestion)
                        {
                            ((ContentLibraryQuestion)projectObject).AllowEdit = GeneralFunctions.ToBool(attribute.Value);
                        }

                        break;

                    // ContentLibraryQuestion is tested before ContentItem, and each keeps its own
                    // KeepSourceFormatting flag.
                    case "KeepSourceFormatting":
                        if (projectObject is ContentLibraryQuestion)
                        {
                            ((ContentLibraryQuestion)projectObject).KeepSourceFormatting = GeneralFunctions.ToBool(attribute.Value);
                        }
                        else
                        if (projectObject is ContentItem)
                        {
                            ((ContentItem)projectObject).KeepSourceFormatting = GeneralFunctions.ToBool(attribute.Value);
                        }

                        break;

                    // The attribute ContentItemGuid fills ExistingContentItemGuid on a
                    // ContentLibraryQuestion. On a ContentItem, the item's own guid comes from the
                    // Id case.
                    case "ContentItemGuid":
                        if (projectObject is ContentLibraryQuestion)
                        {
                            ((ContentLibraryQuestion)projectObject).ExistingContentItemGuid = new System.Guid(attribute.Value);
                        }

                        break;

                    case "RestrictionFolder":
                        if (projectObject is ContentLibraryQuestion)
                        {
                            ((ContentLibraryQuestion)projectObject).ContentFolderRestriction = new System.Guid(attribute.Value);
                        }

                        break;

                    case "RestrictionFolderName":
                        if (projectObject is ContentLibraryQuestion)
                        {
                            ((ContentLibraryQuestion)projectObject).ContentFolderRestrictionName = attribute.Value;
                        }

                        break;

                    // The attachment file name is kept as text and never parsed.
                    case "AttachmentFileName":
                        if (projectObject is ContentLibraryQuestion)
                        {
                            ((ContentLibraryQuestion)projectObject).AttachmentFileName = attribute.Value;
                        }

                        break;

                    // ValidExtensions is kept as one raw string with no splitting, unlike the
                    // comma lists of ByDay or RepeatBookmark.
                    case "ValidExtensions":
                        if (projectObject is ContentLibraryQuestion)
                        {
                            ((ContentLibraryQuestion)projectObject).ValidExtensions = attribute.Value;
                        }
                        break;

                    case "BarcodeSubType":
                        if (projectObject is BarcodeQuestion)
                        {
                            ((BarcodeQuestion)projectObject).BarcodeSubType = Convert.ToInt32(attribute.Value);
                        }

                        break;

                    case "BarcodeCodeLocation":
                        if (projectObject is BarcodeQuestion)
                        {
                            ((BarcodeQuestion)projectObject).BarcodeCodeLocation = (BarcodeCodeLocation)Functions.FastStringToInt(attribute.Value);
                        }
                        break;

                    // The invariant culture makes "1.5" parse the same on every machine culture.
                    // Commas are not decimal separators here.
                    case "Rotation":
                        // With invariant formatting and the default float styles, "90" gives 90
                        // and "-12.5" gives -12.5. "1,5" gives 15, because the comma is read as a
                        // thousands separator. Empty text throws FormatException.
                        if (projectObject is BarcodeQuestion)
                        {
                            ((BarcodeQuestion)projectObject).Rotation = float.Parse(attribute.Value, CultureInfo.InvariantCulture.NumberFormat);
                        }

                        break;

                    // Columns and Rows below are whole numbers from FastStringToInt and apply only
                    // to BarcodeQuestion.
                    case "Columns":
                        if (projectObject is BarcodeQuestion)
                        {
                            ((BarcodeQuestion)projectObject).Columns = Functions.FastStringToInt(attribute.Value);
                        }

                        break;

                    case "Rows":
                        if (projectObject is BarcodeQuestion)
                        {
                            ((BarcodeQuestion)projectObject).Rows = Functions.FastStringToInt(attribute.Value);
                        }

                        break;

                    // Four types keep a formula string, and the first matching test wins.
                    // VariableAnswer is checked before DatasourceAnswer, and Rule and DisplayField
                    // are reached only when both answer tests fail.
                    case "Formula":
                        if (projectObject is VariableAnswer)
                        {
                            ((VariableAnswer)projectObject).Formula = attribute.Value;
                        }
                        else
                        if (projectObject is DatasourceAnswer)
                        {
                            ((DatasourceAnswer)projectObject).Formula = attribute.Value;
                        }
                        else
                        if (projectObject is Rule)
                        {
                            ((Rule)projectObject).Formula = attribute.Value;
                        }
                        else
                        if (projectObject is DisplayField)
                        {
                            ((DisplayField)projectObject).Formula = attribute.Value;
                        }

                        break;

                    // LogicAnswer is tested first and breaks. A LanguageTranslation keeps the tag
                    // value as an entry keyed "TagValue".
                    case "TagValue":
                        if (projectObject is LogicAnswer)
                        {
                            ((LogicAnswer)projectObject).TagValue = attribute.Value;
                            break;
                        }

                        if (projectObject is LanguageTranslation)
                        {
                            ((LanguageTranslation)projectObject).Translations.Add(attribute.Name.LocalName, attribute.Value);
                        }

                        break;

                    // Answer images use the Image... names, InkQuestion background images use
                    // Back..., and ContentItem uses the bare MaxHeight, MaxWidth, UnitOfMeasure
                    // and StretchToFit. The three families parse sizes the same invariant way as
                    // Rotation.
                    case "ImageMaxHeight":
                        if (projectObject is Answer)
                        {
                            ((Answer)projectObject).ImageSettings.MaxHeight = double.Parse(attribute.Value, CultureInfo.InvariantCulture.NumberFormat);
                        }

                        break;

                    // This writes into the InkQuestion's ImageSettings, which must already exist,
                    // just as an Answer's does for ImageMaxHeight.
                    case "BackMaxHeight":
                        if (projectObject is InkQuestion)
                        {
                            ((InkQuestion)projectObject).ImageSettings.MaxHeight = double.Parse(attribute.Value, CultureInfo.InvariantCulture.NumberFormat);
                        }

                        break;

                    case "ImageMaxWidth":
                        if (projectObject is Answer)
                        {
                            ((Answer)projectObject).ImageSettings.MaxWidth = double.Parse(attribute.Value, CultureInfo.InvariantCulture.NumberFormat);
                        }

                        break;

                    case "BackMaxWidth":
                        if (projectObject is InkQuestion)
                        {
                            ((InkQuestion)projectObject).ImageSettings.MaxWidth = double.Parse(attribute.Value, CultureInfo.InvariantCulture.NumberFormat);
                        }

                        break;

                    // The stretch flag on answers and the BackStretchToFit flag below both go
                    // through ToBool into the relevant ImageSettings.
                    case "ImageStretchToFit":
                        if (projectObject is Answer)
                        {
                            ((Answer)projectObject).ImageSettings.StretchToFit = GeneralFunctions.ToBool(attribute.Value);
                        }

                        break;

                    case "BackStretchToFit":
                        if (projectObject is InkQuestion)
                        {
                            ((InkQuestion)projectObject).ImageSettings.StretchToFit = GeneralFunctions.ToBool(attribute.Value);
                        }

                        break;

                    // Only this Answer variant maps -1. BackUnitOfMeasure and UnitOfMeasure cast
                    // their number directly, so -1 there becomes (UnitsOfMeasure)(-1) and not
                    // Automatic.
                    case "ImageUnitOfMeasure":
                        if (projectObject is Answer)
                        {
                            // -1 is mapped to Automatic. Every other number is cast straight to
                            // the enum without a range check.
                            var units = Convert.ToInt32(attribute.Value);
                            if (units == -1)
                            {
                                ((Answer)projectObject).ImageSettings.UnitOfMeasure = UnitsOfMeasure.Automatic;
                            }
                            else
                            {
                                ((Answer)projectObject).ImageSettings.UnitOfMeasure = (UnitsOfMeasure)units;
                            }
                        }

                        break;

                    // Parsed with FastStringToInt, whereas the Answer variant above uses
                    // Convert.ToInt32, and there is no -1 mapping here.
                    case "BackUnitOfMeasure":
                        if (projectObject is InkQuestion)
                        {
                            ((InkQuestion)projectObject).ImageSettings.UnitOfMeasure = (UnitsOfMeasure)Functions.FastStringToInt(attribute.Value);
                        }

                        break;

                    // Only answers whose parent question is an address prompt, variable,
                    // datasource or geolocation take a data field. Answers under any other
                    // question type ignore FieldName.
                    case "FieldName":
                        // For an Answer, parent is cast to Question before anything else, so here
                        // it must be a Question; a parent of another type throws
                        // InvalidCastException. Objects that are not answers ignore FieldName
                        // entirely.
                        if (projectObject is Answer)
                        {
                            // Answers under any question type not listed here fall out of this
                            // inner switch with no case matched, and their DataField stays as it
                            // was.
                            switch (((Question)parent).QuestionTypeID)
                            {
                                case QuestionType.QuestionTypeEnum.AddressPrompt:
                                case QuestionType.QuestionTypeEnum.Variable:
                                case QuestionType.QuestionTypeEnum.Datasource:
                                case QuestionType.QuestionTypeEnum.Geolocation:
                                    ((Answer)projectObject).DataField = attribute.Value;

                                    if (parent != null)
                                    {
                                        // Under a datasource question the answer must be a
                                        // DatasourceAnswer, or the Concatenate casts below throw
                                        // InvalidCastException. DataField was just assigned from
                                        // the attribute, so a non-empty FieldName always clears
                                        // Concatenate. An empty one sets it only when the bracket
                                        // test passes and otherwise leaves it unchanged.
                                        if (((Question)parent).QuestionTypeID == QuestionType.QuestionTypeEnum.Datasource)
                                        {
                                            // For a datasource answer with an empty field name, a
                                            // FormatString wrapped in square brackets marks it as
                                            // concatenated. For example, "[A] [B]" sets
                                            // Concatenate and "A" leaves it unchanged.
                                            // FormatString is read as it stands at this point, so
                                            // it only counts if its attribute came earlier in the
                                            // node.
                                            if (string.IsNullOrEmpty(((Answer)projectObject).DataField))
                                            {
                                                //  If I don't have anything in the datafield, then it must be concat
                                                if (((Answer)projectObject).FormatString.StartsWith('[') && ((Answer)projectObject).FormatString.EndsWith(']'))
                                                    ((DatasourceAnswer)projectObject).Concatenate = true;
                                            }
                                            else
                                            {
                                                ((DatasourceAnswer)projectObject).Concatenate = false;
                                            }
                                        }
                                    }
                                    break;
                            }
                        }

                        break;

                    // The comparison is exact: "Y" counts as true, while "Yes" and " 1" with a
                    // leading space count as false. Every HideValue attribute present sets the
                    // flag one way or the other; when the attribute is absent, the flag is left as
                    // it was.
                    case "HideValue":
                        if (projectObject is LogicAnswer)
                        {
                            hideValueText = attribute.Value;

                            // Only Y, y, T, t and 1 count as true. Any other text, including
                            // "true", sets HideValue to false.
                            if (hideValueText == "Y" || hideValueText == "y" || (hideValueText == "T" || hideValueText == "t") || hideValueText == "1")
                            {
                                ((LogicAnswer)projectObject).HideValue = true;
                            }
                            else
                            {
                                ((LogicAnswer)projectObject).HideValue = false;
                            }
                        }
                        break;

                    // The writeback field is stored on every Answer as raw text, empty included.
                    case "WritebackField":
                        if (projectObject is Answer)
                        {
                            ((Answer)projectObject).WritebackField = attribute.Value;
                        }

                        break;

                    // GroupLogicAnswer is tested first and breaks. A LanguageTranslation keeps the
                    // text as an entry keyed "DisplayText".
                    case "DisplayText":
                        if (projectObject is GroupLogicAnswer)
                        {
                            ((GroupLogicAnswer)projectObject).DisplayText = attribute.Value;
                            break;
                        }

                        if (projectObject is LanguageTranslation)
                        {
                            ((LanguageTranslation)projectObject).Translations.Add(attribute.Name.LocalName, attribute.Value);
                        }

                        break;

                    // When the value is false, the answer's mode is always set to None. When it is
                    // true, a mode that is already set is kept, and None is upgraded to SaveById.
                    // A later SaveToAnswerFileBy attribute overwrites the result either way.
                    case "SaveToAnswerFile":
                        // Answer is tested before Question. On a Question the flag is a plain
                        // boolean with no mode. On an Answer, a false value placed after
                        // SaveToAnswerFileBy resets the mode to None, while a true value keeps
                        // whatever mode SaveToAnswerFileBy already chose.
                        saveToAnswerFile = GeneralFunctions.ToBool(attribute.Value);
                        if (projectObject is Answer)
                        {
                            if (!saveToAnswerFile)
                                ((Answer)projectObject).SaveToAnswerFileBy = Answer.SaveAnswerByEnum.None;
                            else
                            if (((Answer)projectObject).SaveToAnswerFileBy == Answer.SaveAnswerByEnum.None)
                                ((Answer)projectObject).SaveToAnswerFileBy = Answer.SaveAnswerByEnum.SaveById;
                        }
                        else
                        if (projectObject is Question)
                        {
                            ((Question)projectObject).SaveToAnswerFile = saveToAnswerFile;
                        }
                        break;

                    // The integer is cast to SaveAnswerByEnum without a range check and overwrites
                    // whatever SaveToAnswerFile chose earlier in the node.
                    case "SaveToAnswerFileBy":
                        if (projectObject is Answer)
                        {
                            ((Answer)projectObject).SaveToAnswerFileBy = (Answer.SaveAnswerByEnum)Functions.FastStringToInt(attribute.Value);
                        }

                        break;

                    // Answer and Question both store the label as SaveToAnswerFileLabel. Answer is
                    // tested first.
                    case "AnswerFileLabel":
                        if (projectObject is Answer)
                        {
                            ((Answer)projectObject).SaveToAnswerFileLabel = attribute.Value;
                        }
                        else
                        if (projectObject is Question)
                        {
                            ((Question)projectObject).SaveToAnswerFileLabel = attribute.Value;
                        }

                        break;

                    // The conversion type is cast unchecked to DataConvertType. The pattern below
                    // is stored as raw text whatever the type is, and nothing here checks that the
                    // two fit together.
                    case "DataConvertType":
                        if (projectObject is DatasourceAnswer)
                        {
                            ((DatasourceAnswer)projectObject).DataConvertType = (DataConvertType)Functions.FastStringToInt(attribute.Value);
                        }

                        break;

                    // Only DatasourceAnswer takes a pattern, and it is stored as written.
                    case "DataConvertPattern":
                        if (projectObject is DatasourceAnswer)
                        {
                            ((DatasourceAnswer)projectObject).DataConvertPattern = attribute.Value;
                        }

                        break;

                    // The attribute DefaultSelected fills IsDefaultSelected on a GroupLogicAnswer
                    // only.
                    case "DefaultSelected":
                        if (projectObject is GroupLogicAnswer)
                        {
                            ((GroupLogicAnswer)projectObject).IsDefaultSelected = GeneralFunctions.ToBool(attribute.Value);
                        }

                        break;

                    // Each occurrence replaces CloseGapPlaceholder with a new reference. Unlike
                    // the Name case for placeholder lists, nothing is appended.
                    case "CloseGapBookmark":
                        if (projectObject is Placeholder)
                        {
                            // The type comes from CloseGapType on the same node, found by lookup
                            // regardless of attribute order. Without it the type is Data.
                            var typeId = PlaceholderType.Bookmark;
                            // The fallback assigned above is Bookmark, and CloseGapType is cast
                            // without a range check. CloseGapType has no case of its own, so this
                            // lookup is the only place it is read.
                            if (xmlNode.Attribute("CloseGapType") != null)
                            {
                                typeId = (PlaceholderType)Functions.FastStringToInt(xmlNode.Attribute("CloseGapType").Value);
                            }

                            var reference = new PlaceholderReference
                            {
                                Name = attribute.Value,
                                Type = typeId
                            };

                            ((Placeholder)projectObject).CloseGapPlaceholder = reference;
                        }
                        break;

                    // The namespace text is stored on the Placeholder as written.
                    case "XmlNamespace":
                        if (projectObject is Placeholder)
                        {
                            ((Placeholder)projectObject).XmlNamespace = attribute.Value;
                        }
                        break;

                    // The integer is cast unchecked to PlaceholderBehaviour.
                    case "Behaviour":
                        if (projectObject is Placeholder)
                        {
                            ((Placeholder)projectObject).Behaviour = (PlaceholderBehaviour)Functions.FastStringToInt(attribute.Value);
                        }
                        break;

                    // An external placeholder never keeps a document guid. The "DocumentGuid" case
                    // applies the same rule, so the outcome does not depend on which attribute
                    // comes first.
                    case "External":
                        // DocumentGuid is cleared only when External comes out true. A false
                        // External leaves any guid that is already set in place.
                        if (projectObject is Placeholder)
                        {
                            Placeholder placeholder = (Placeholder)projectObject;
                            placeholder.External = GeneralFunctions.ToBool(attribute.Value);

                            if (placeholder.External)
                                placeholder.DocumentGuid = Guid.Empty;
                        }
                        break;

                    // The reversing flag is stored on Placeholder only and is not tied here to the
                    // HideValue flag of logic answers.
                    case "ReverseHideValue":
                        if (projectObject is Placeholder)
                        {
                            ((Placeholder)projectObject).ReverseHideValue = GeneralFunctions.ToBool(attribute.Value);
                        }

                        break;


                    // Non-numeric or empty values are skipped, so the scale keeps its current
                    // value.
                    case "ContentImageSizeScale":
                        // Both checks must pass before parsing. Once they do, the invariant parse
                        // applies, so "0.5" gives 0.5, and any text IsNumeric accepts still has to
                        // satisfy double.Parse.
                        if (projectObject is Placeholder && !string.IsNullOrEmpty(attribute.Value) && Functions.IsNumeric(attribute.Value))
                        {
                            ((Placeholder)projectObject).ContentImageScale = double.Parse(attribute.Value, CultureInfo.InvariantCulture.NumberFormat);
                        }
                        break;

                    // Both ids of a RoutingElementType are set from the same value and must stay
                    // equal. A RoutingOption likewise gets the same guid as element type and
                    // option.
                    case "Id":
                        // ContentItem, RoutingElementType, RoutingOption and FragmentOutput share
                        // this mixed-case name. The uppercase "ID" case below serves WorkflowState
                        // and Action, and the switch tells the two apart only by letter case.
                        if (projectObject is ContentItem)
                        {
                            ((ContentItem)projectObject).ContentItemGuid = new System.Guid(attribute.Value);
                        }
                        else
                        if (projectObject is RoutingElementType)
                        {
                            ((RoutingElementType)projectObject).RoutingElementTypeId = new System.Guid(attribute.Value);
                            ((RoutingElementType)projectObject).RoutingTypeId = new System.Guid(attribute.Value); //  These need to be the same
                        }
                        else
                        if (projectObject is RoutingOption)
                        {
                            ((RoutingOption)projectObject).ElementTypeId = new System.Guid(attribute.Value);
                            ((RoutingOption)projectObject).RoutingOptionGuid = new System.Guid(attribute.Value);
                        }
                        else
                        if (projectObject is FragmentOutput)
                        {
                            ((FragmentOutput)projectObject).OutputGuid = new Guid(attribute.Value);
                        }
                        break;

                    // WorkflowState stores the guid as Id, Action as ActionGuid. A WorkflowState
                    // written with "Id" in mixed case matches the case above and is ignored there.
                    case "ID":
                        if (projectObject is WorkflowState)
                        {
                            ((WorkflowState)projectObject).Id = new Guid(attribute.Value);
                        }
                        else
                        if (projectObject is Action)
                        {
                            ((Action)projectObject).ActionGuid = new Guid(attribute.Value);
                        }
                        break;

                    // ContentItem stores this as ContentInstanceId, while Placeholder stores it as
                    // ContentId.
                    case "InstanceId":
                        // The text must be a valid guid for both types. Empty InstanceId throws
                        // FormatException.
                        if (projectObject is ContentItem)
                        {
                            ((ContentItem)projectObject).ContentInstanceId = new Guid(attribute.Value);
                        }
                        else
                        if (projectObject is Placeholder)
                        {
                            ((Placeholder)projectObject).ContentId = new System.Guid(attribute.Value);
                        }
                        break;

                    // The number is cast to ContentType unchecked, the same enum that
                    // ContentTypeRestriction uses.
                    case "ContentTypeId":
                        if (projectObject is ContentItem)
                        {
                            ((ContentItem)projectObject).ContentTypeId = (Cybevex.Model.ContentType)Functions.FastStringToInt(attribute.Value);
                        }
                        break;

                    // Only Section takes a Description attribute. RoutingElementType gets its
                    // description from the Name case.
                    case "Description":
                        if (projectObject is Section)
                        {
                            ((Section)projectObject).Description = attribute.Value;
                        }

                        break;

                    // The bare MaxHeight and MaxWidth apply only to ContentItem and parse the
                    // invariant way. Answers use ImageMaxHeight and ImageMaxWidth instead.
                    case "MaxHeight":
                        if (projectObject is ContentItem)
                        {
                            ((ContentItem)projectObject).ImageSettings.MaxHeight = double.Parse(attribute.Value, CultureInfo.InvariantCulture.NumberFormat);
                        }
                        break;

                    case "MaxWidth":
                        if (projectObject is ContentItem)
                        {
                            ((ContentItem)projectObject).ImageSettings.MaxWidth = double.Parse(attribute.Value, CultureInfo.InvariantCulture.NumberFormat);
                        }

                        break;

                    case "UnitOfMeasure":
                        if (projectObject is ContentItem)
                        {
                            ((ContentItem)projectObject).ImageSettings.UnitOfMeasure = (UnitsOfMeasure)Functions.FastStringToInt(attribute.Value);
                        }

                        break;

                    // The bare StretchToFit applies only to ContentItem. Answers use
                    // ImageStretchToFit and ink backgrounds use BackStretchToFit.
                    case "StretchToFit":
                        if (projectObject is ContentItem)
                        {
                            ((ContentItem)projectObject).ImageSettings.StretchToFit = GeneralFunctions.ToBool(attribute.Value);
                        }

                        break;

                    // Only ContentItem keeps an AttachmentName. ContentLibraryQuestion uses
                    // AttachmentFileName.
                    case "AttachmentName":
                        if (projectObject is ContentItem)
                        {
                            ((ContentItem)projectObject).AttachmentName = attribute.Value;
                        }
                        break;

                    // The Metadata-prefixed names map onto the unprefixed properties of a
                    // MetadataElement. MetadataName fills Name, MetadataTypeId fills ElementTypeId
                    // as a plain int, and MetadataText fills FixedValue.
                    case "MetadataGuid":
                        if (projectObject is MetadataElement)
                        {
                            ((MetadataElement)projectObject).MetadataGuid = new System.Guid(attribute.Value);
                        }
                        break;

                    case "MetadataName":
                        if (projectObject is MetadataElement)
                        {
                            ((MetadataElement)projectObject).Name = attribute.Value;
                        }
                        break;

                    case "MetadataTypeId":
                        if (projectObject is MetadataElement)
                        {
                            ((MetadataElement)projectObject).ElementTypeId = Functions.FastStringToInt(attribute.Value);
                        }
                        break;

                    case "MetadataText":
                        if (projectObject is MetadataElement)
                        {
                            ((MetadataElement)projectObject).FixedValue = attribute.Value;
                        }
                        break;

                    // The answer guid must be valid text; empty throws FormatException.
                    case "MetadataAnswerGuid":
                        if (projectObject is MetadataElement)
                        {
                            ((MetadataElement)projectObject).AnswerGuid = new System.Guid(attribute.Value);
                        }
                        break;


                    // These names come from different routing element kinds, and all of them feed
                    // the same RoutingOption field. The same holds for the alias groups below.
                    case "RoutingOptionGuid":
                    case "ActionInputGuid":
                    case "EscalationInputGuid":
                    case "InputGuid":
                    case "OutputGuid":
                        if (projectObject is RoutingOption)
                        {
                            ((RoutingOption)projectObject).RoutingOptionGuid = new System.Guid(attribute.Value);
                        }
                        break;
                    // Unlike the alias groups around it, RoutingTypeId is accepted under this one
                    // name only.
                    case "RoutingTypeId":
                        if (projectObject is RoutingOption)
                        {
                            ((RoutingOption)projectObject).RoutingTypeId = new System.Guid(attribute.Value);
                        }
                        break;
                    // The Id case also writes ElementTypeId for a RoutingOption, so when a node
                    // carries both Id and one of these names, the later attribute wins.
                    case "RoutingElementTypeId":
                    case "ActionAttributeId":
                    case "EscalationInputTypeId":
                    case "InputTypeId":
                        if (projectObject is RoutingOption)
                        {
                            ((RoutingOption)projectObject).ElementTypeId = new System.Guid(attribute.Value);
                        }
                        break;

                    // The number is cast to RoutingSourceType unchecked. Nothing here checks that
                    // the source type matches which of the question, answer, field or fixed-value
                    // attributes are present; each is stored independently.
                    case "RoutingSourceTypeId":
                    case "ActionAttributeSourceTypeId":
                    case "EscalationInputSourceTypeId":
                    case "InputSourceTypeId":
                    case "OutputSourceTypeId":
                        if (projectObject is RoutingOption)
                        {
                            ((RoutingOption)projectObject).SourceType = (RoutingSourceType)Functions.FastStringToInt(attribute.Value);
                        }
                        break;
                    // These guid aliases throw FormatException on empty or malformed text, as do
                    // the answer-guid aliases below.
                    case "RoutingQuestionGuid":
                    case "ActionAttributeQuestionGuid":
                    case "EscalationInputQuestionReference":
                    case "InputQuestionGuid":
                    case "OutputQuestionGuid":
                        if (projectObject is RoutingOption)
                        {
                            ((RoutingOption)projectObject).QuestionGuid = new System.Guid(attribute.Value);
                        }
                        break;

                    case "RoutingAnswerGuid":
                    case "ActionAttributeAnswerGuid":
                    case "EscalationInputAnswerReference":
                    case "InputAnswerGuid":
                    case "OutputAnswerGuid":
                        if (projectObject is RoutingOption)
                        {
                            ((RoutingOption)projectObject).AnswerGuid = new System.Guid(attribute.Value);
                        }
                        break;

                    // Field names are stored as raw text under any of the five aliases, empty
                    // included.
                    case "RoutingFieldName":
                    case "ActionAttributeFieldName":
                    case "EscalationInputFieldName":
                    case "InputFieldName":
                    case "OutputFieldName":
                        if (projectObject is RoutingOption)
                        {
                            ((RoutingOption)projectObject).FieldName = attribute.Value;
                        }
                        break;

                    // Only these three names feed FixedValue here. EscalationInputValue and
                    // ActionAttributeFixedValue have their own case below because they also serve
                    // translations.
                    case "RoutingFixedValue":
                    case "InputFixedValue":
                    case "OutputFixedValue":
                        if (projectObject is RoutingOption)
                        {
                            ((RoutingOption)projectObject).FixedValue = attribute.Value;
                        }
                        break;

                    // These two also fall back to a translation entry, which the other fixed-value
                    // names do not.
                    case "EscalationInputValue":
                    case "ActionAttributeFixedValue":
                        if (projectObject is RoutingOption)        
                        {
                            ((RoutingOption)projectObject).FixedValue = attribute.Value;
                        }
                        else
                        if (projectObject is LanguageTranslation)
                        {
                            ((LanguageTranslation)projectObject).Translations.Add(attribute.Name.LocalName, attribute.Value);
                        }
                        break;

                    // Only two aliases set Key. Escalation inputs and outputs have no key
                    // attribute in this switch.
                    case "ActionAttributeKey":
                    case "InputKey":
                        if (projectObject is RoutingOption)
                        {
                            ((RoutingOption)projectObject).Key = attribute.Value;
                        }
                        break;

                    // DocumentTemplate, Placeholder, ActionDocument and FragmentDocument all store
                    // a document guid. Only a Placeholder can end up with Guid.Empty. For the
                    // other three, empty or malformed text throws FormatException.
                    case "DocumentGuid":
                        if (projectObject is DocumentTemplate)
                        {
                            ((DocumentTemplate)projectObject).DocumentGuid = new System.Guid(attribute.Value);
                        }
                        else
                        if (projectObject is Placeholder)
                        {
                            // This pairs with "External": if External was already read as true,
                            // any guid in the XML is discarded.
                            Placeholder placeholder = (Placeholder)projectObject;
                            // When External is already true the text is not parsed at all, so even
                            // malformed text does not throw. Otherwise it must be a valid guid.
                            if (placeholder.External)
                                placeholder.DocumentGuid = System.Guid.Empty;
                            else
                                placeholder.DocumentGuid = new System.Guid(attribute.Value);
                        }
                        else
                        if (projectObject is Cybevex.Model.ActionDocument)
                        {
                            ((Cybevex.Model.ActionDocument)projectObject).DocumentGuid = new System.Guid(attribute.Value);
                        }
                        else
                        if (projectObject is FragmentDocument)
                        {
                            ((FragmentDocument)projectObject).DocumentGuid = new System.Guid(attribute.Value);
                        }
                        break;

                    // The attribute DocumentName fills Name on a DocumentTemplate. Other document
                    // types ignore it.
                    case "DocumentName":
                        if (projectObject is DocumentTemplate)
                        {
                            ((DocumentTemplate)projectObject).Name = attribute.Value;
                        }
                        break;

                    // DocumentTemplate and FragmentDocument cast the same number to the same
                    // TemplateFormatType.
                    case "FormatType":
                        if (projectObject is DocumentTemplate)
                        {
                            ((DocumentTemplate)projectObject).FormatType = (Cybevex.Model.TemplateFormatType)Functions.FastStringToInt(attribute.Value);
                        }
                        else
                        if (projectObject is FragmentDocument)
                        {
                            ((FragmentDocument)projectObject).FormatType = (Cybevex.Model.TemplateFormatType)Functions.FastStringToInt(attribute.Value);
                        }
                        break;

                    case "FileName":
                        if (projectObject is DocumentTemplate)
                        {
                            ((DocumentTemplate)projectObject).FileName = attribute.Value;
                        }
                        break;

                    // AllowNameChange applies to DocumentTemplate only, as do FileName above and
                    // Colour below.
                    case "AllowNameChange":
                        if (projectObject is DocumentTemplate)
                        {
                            ((DocumentTemplate)projectObject).AllowNameChange = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    // The number is cast unchecked to PlaceholderColour.
                    case "Colour":
                        if (projectObject is DocumentTemplate)
                        {
                            ((DocumentTemplate)projectObject).Colour = (PlaceholderColour)Functions.FastStringToInt(attribute.Value);
                        }
                        break;

                    // Unlike ContentImageSizeScale on Placeholder, this parse has no numeric check
                    // in front of it, so empty or non-numeric text throws FormatException.
                    case "ImageSizeScale":
                        if (projectObject is Answer)
                        {
                            ((Answer)projectObject).ImageSettings.SizeScale = double.Parse(attribute.Value, CultureInfo.InvariantCulture.NumberFormat);
                        }
                        break;


                    // RuleType, Expression and Message apply to ValidationRule only. The enum cast
                    // is unchecked, and the two texts are stored as written.
                    case "RuleType":
                        if (projectObject is ValidationRule)
                        {
                            ((ValidationRule)projectObject).RuleType = (Cybevex.Model.ValidationRuleType)Functions.FastStringToInt(attribute.Value);
                        }
                        break;

                    case "Expression":
                        if (projectObject is ValidationRule)
                        {
                            ((ValidationRule)projectObject).Expression = attribute.Value;
                        }
                        break;

                    case "Message":
                        if (projectObject is ValidationRule)
                        {
                            ((ValidationRule)projectObject).Message = attribute.Value;
                        }
                        break;

                    // The chain tests Section, Column, TabPage, ChartProperties, Axis, then
                    // LanguageTranslation, and ButtonQuestion last. A ButtonQuestion reaches its
                    // own branch only after failing every earlier test.
                    case "Title":
                        if (projectObject is Section)
                        {
                            ((Section)projectObject).Title = attribute.Value;
                        }
                        else
                         if (projectObject is Column)
                        {
                            ((Column)projectObject).Title = attribute.Value;
                        }
                        else
                         if (projectObject is TabPage)
                        {
                            ((TabPage)projectObject).Title = attribute.Value;
                        }
                        else
                         if (projectObject is ChartProperties)
                        {
                            ((ChartProperties)projectObject).Title = attribute.Value;
                        }
                        else
                         if (projectObject is Axis)
                        {
                            ((Axis)projectObject).Title = attribute.Value;
                        }
                        else
                        if (projectObject is LanguageTranslation)
                        {
                            ((LanguageTranslation)projectObject).Translations.Add(attribute.Name.LocalName, attribute.Value);
                        }
                        else
                        if (projectObject is ButtonQuestion)
                        {
                            ((ButtonQuestion)projectObject).Title = attribute.Value;
                        }
                        break;

                    // Enum names are matched ignoring case, so "left" and "Left" both parse.
                    // Unknown text throws.
                    case "TextPosition":
                        // Enum.Parse also accepts a number written as text, so "7" is stored as
                        // (TextPosition)7 even when no member has that value.
                        if (projectObject is Question)
                        {
                            ((Question)projectObject).TextPosition = (TextPosition)System.Enum.Parse(typeof(TextPosition), attribute.Value, true);
                        }
                        break;

                    // The attribute CssClass fills CssStyle on six types, tested in order from
                    // Question to TabPage.
                    case "CssClass":
                        if (projectObject is Question)
                        {
                            ((Question)projectObject).CssStyle = attribute.Value;
                        }
                        else
                        if (projectObject is Page)
                        {
                            ((Page)projectObject).CssStyle = attribute.Value;
                        }
                        else
                        if (projectObject is Section)
                        {
                            ((Section)projectObject).CssStyle = attribute.Value;
                        }
                        else
                        if (projectObject is Column)
                        {
                            ((Column)projectObject).CssStyle = attribute.Value;
                        }
                        else
                        if (projectObject is TabGroup)
                        {
                            ((TabGroup)projectObject).CssStyle = attribute.Value;
                        }
                        else
                        if (projectObject is TabPage)
                        {
                            ((TabPage)projectObject).CssStyle = attribute.Value;
                        }
                        break;

                    // Convert.ToInt32 means "5" gives 5 and "0.5" throws FormatException, so
                    // increments must be whole numbers even though NumericQuestion bounds are
                    // decimals.
                    case "Increment":
                        if (projectObject is NumericQuestion)
                        {
                            ((NumericQuestion)projectObject).Increment = Convert.ToInt32(attribute.Value);
                        }

                        break;

                    // Column and NumericQuestion take Width. UserPromptQuestion and
                    // DatasourceQuestion store it as TextBoxWidth.
                    case "Width":
                        // Every branch parses with Convert.ToInt32, so "100" gives 100 and "100px"
                        // throws FormatException. The first matching type in the chain wins.
                        if (projectObject is Column)
                        {
                            ((Column)projectObject).Width = Convert.ToInt32(attribute.Value);
                        }
                        else
                        if (projectObject is UserPromptQuestion)
                        {
                            ((UserPromptQuestion)projectObject).TextBoxWidth = Convert.ToInt32(attribute.Value);
                        }
                        else
                        if (projectObject is DatasourceQuestion)
                        {
                            ((DatasourceQuestion)projectObject).TextBoxWidth = Convert.ToInt32(attribute.Value);
                        }
                        else
                        if (projectObject is NumericQuestion)
                        {
                            ((NumericQuestion)projectObject).Width = Convert.ToInt32(attribute.Value);
                        }

                        break;

                    // The attribute LQWidth fills LeftQuestionWidth on every Question, parsed as a
                    // whole number.
                    case "LQWidth":
                        if (projectObject is Question)
                        {
                            ((Question)projectObject).LeftQuestionWidth = Convert.ToInt32(attribute.Value);
                        }

                        break;

                    // Column and Question parse the same WidthType enum by name, ignoring case,
                    // and Column is tested first. An unknown name throws ArgumentException.
                    case "WidthType":
                        if (projectObject is Column)
                        {
                            ((Column)projectObject).WidthType = (WidthType)System.Enum.Parse(typeof(WidthType), attribute.Value, true);
                        }
                        else
                         if (projectObject is Question)
                        {
                            ((Question)projectObject).WidthType = (WidthType)System.Enum.Parse(typeof(WidthType), attribute.Value, true);
                        }

                        break;

                    // The attribute Repeated fills IsRepeated on Section and Page. An Action takes
                    // the separate IsRepeated attribute.
                    case "Repeated":
                        if (projectObject is Section)
                        {
                            ((Section)projectObject).IsRepeated = GeneralFunctions.ToBool(attribute.Value);
                        }
                        else
                        if (projectObject is Page)
                        {
                            ((Page)projectObject).IsRepeated = GeneralFunctions.ToBool(attribute.Value);
                        }

                        break;

                    // Same splitting rule as DataTableRepeatBookmark. An empty value leaves the
                    // current list untouched.
                    case "RepeatBookmark":
                        // Each part is typed Bookmark. For example, "A,B" on a Page replaces its
                        // list with references A and B, both Bookmark. Section is tested first.
                        if (projectObject is Section && !string.IsNullOrEmpty(attribute.Value))
                        {
                            ((Section)projectObject).RepeatPlaceholders = new List<PlaceholderReference>(attribute.Value.Split(new[] { ',' }).Select(bm => new PlaceholderReference { Name = bm, Type = PlaceholderType.Bookmark }));

                        }
                        else
                        if (projectObject is Page && !string.IsNullOrEmpty(attribute.Value))
                        {
                            ((Page)projectObject).RepeatPlaceholders = new List<PlaceholderReference>(attribute.Value.Split(new[] { ',' }).Select(bm => new PlaceholderReference { Name = bm, Type = PlaceholderType.Bookmark }));
                        }
                        break;

                    // Only Page takes a repeat title. A Section uses RepeatName for its repeat
                    // label.
                    case "RepeatTitle":
                        if (projectObject is Page)
                        {
                            ((Page)projectObject).RepeatTitle = attribute.Value;
                        }
                        
                        break;


                    // GroupBy applies to Column only.
                    case "GroupBy":
                        if (projectObject is Column)
                        {
                            ((Column)projectObject).GroupBy = GeneralFunctions.ToBool(attribute.Value);
                        }

                        break;

                    // A Condition or Rule stores this as its parent item. A ValidationRule stores
                    // it as its question guid.
                    case "QID":
                        if (projectObject is Condition)
                        {
                            ((Condition)projectObject).ParentItemGuid = new Guid(attribute.Value);
                        }
                        else
                        if (projectObject is Rule)
                        {
                            ((Rule)projectObject).ParentItemGuid = new Guid(attribute.Value);
                        }
                        else
                        if (projectObject is ValidationRule)
                        {
                            ((ValidationRule)projectObject).QuestionGuid = new Guid(attribute.Value);
                        }
                        break;
                    // An empty AID is skipped for all three target types. QID has no such check.
                    case "AID":
                        if (!string.IsNullOrEmpty(attribute.Value))
                        {
                            // AID written after ActionOutput on a Condition wins in turn, because
                            // whichever of the two writes ParentAttributeGuid last stands.
                            if (projectObject is Condition)
                            {
                                ((Condition)projectObject).ParentAttributeGuid = new Guid(attribute.Value);
                            }
                            else
                            if (projectObject is Rule)
                            {
                                ((Rule)projectObject).ParentAttributeGuid = new Guid(attribute.Value);
                            }
                            else
                            if (projectObject is ValidationRule)
                            {
                                ((ValidationRule)projectObject).AnswerGuid = new Guid(attribute.Value);
                            }
                        }
                        break;

                    // ActionId and ActionOutput reuse the parent item and attribute guids of a
                    // Condition, and so overwrite QID and AID values that came earlier in the
                    // node.
                    case "ActionId":
                        if (!string.IsNullOrEmpty(attribute.Value) && projectObject is Condition)
                        {
                            ((Condition)projectObject).ParentItemGuid = new Guid(attribute.Value);
                        }

                        break;

                    case "ActionOutput":
                        if (!string.IsNullOrEmpty(attribute.Value) && projectObject is Condition)
                        {
                            ((Condition)projectObject).ParentAttributeGuid = new Guid(attribute.Value);
                        }

                        break;

                    // TryParse is case-sensitive. On failure result holds the enum's default
                    // value, so an unknown name quietly becomes that default instead of throwing.
                    case "Compare":
                        // Enum.TryParse also accepts numeric text, so "3" yields
                        // (ClauseComparisonType)3 whether or not that member exists. Its bool
                        // result is discarded, so failure cannot be told apart from a real default
                        // value.
                        if (projectObject is Condition)
                        {
                            ClauseComparisonType result;
                            Enum.TryParse(attribute.Value, out result);
                            ((Condition)projectObject).ComparisonType = result;
                        }
                        else
                        if (projectObject is Rule)
                        {
                            ClauseComparisonType result;
                            Enum.TryParse(attribute.Value, out result);
                            ((Rule)projectObject).ComparisonType = result;
                        }
                        break;

                    // The attribute Value fills CompareTo on Condition and Rule as raw text, empty
                    // included.
                    case "Value":
                        if (projectObject is Condition)
                        {
                            ((Condition)projectObject).CompareTo = attribute.Value;
                        }
                        else
                        if (projectObject is Rule)
                        {
                            ((Rule)projectObject).CompareTo = attribute.Value;
                        }
                        break;

                    // The number is cast unchecked to DisplayDirection on a GroupLogicQuestion.
                    case "DisplayDirection":
                        if (projectObject is GroupLogicQuestion)
                        {
                            ((GroupLogicQuestion)projectObject).DisplayDirection = (DisplayDirection)Functions.FastStringToInt(attribute.Value);
                        }

                        break;


                    // Only SortField takes Direction, cast unchecked to SortFieldDirection.
                    case "Direction":
                        if (projectObject is SortField)
                        {
                            ((SortField)projectObject).Direction = (SortFieldDirection)Functions.FastStringToInt(attribute.Value);
                        }

                        break;

                    // Names are matched ignoring case. An unknown name throws ArgumentException.
                    case "ParentType":
                        // Condition, Rule and Filter each parse into their own enum type, so the
                        // same text can be valid for one and throw for another.
                        if (projectObject is Condition)
                        {
                            ((Condition)projectObject).ParentType = (ConditionParentType)Enum.Parse(typeof(ConditionParentType), attribute.Value, true);
                        }
                        else
                        if (projectObject is Rule)
                        {
                            ((Rule)projectObject).ParentType = (RuleParentType)Enum.Parse(typeof(RuleParentType), attribute.Value, true);
                        }
                        else
                        if (projectObject is Filter)
                        {
                            ((Filter)projectObject).ParentType = (FilterParentType)Enum.Parse(typeof(FilterParentType), attribute.Value, true);
                        }
                        break;

                    // The attribute RepChoice fills EveryOrOneOf on a Rule, cast unchecked to
                    // RepeaterChoice.
                    case "RepChoice":
                        if (projectObject is Rule)
                        {
                            ((Rule)projectObject).EveryOrOneOf = (RepeaterChoice)Functions.FastStringToInt(attribute.Value);
                        }
                        break;

                    // ChartProperties and Series cast the same number to ChartColourPalette.
                    case "ColourPalette":
                        if (projectObject is ChartProperties)
                        {
                            ((ChartProperties)projectObject).ColourPalette = (ChartColourPalette)Functions.FastStringToInt(attribute.Value);
                        }
                        else
                        if (projectObject is Series)
                        {
                            ((Series)projectObject).ColourPalette = (ChartColourPalette)Functions.FastStringToInt(attribute.Value);
                        }

                        break;

                    // Chart parts hold colours as integers. ButtonQuestion keeps the raw string.
                    case "BackColour":
                        // Convert.ToInt32 accepts only decimal digits here, so a hex form such as
                        // "#FF0000" throws FormatException, and chart colours must be written as
                        // their integer value. ButtonQuestion is tested last and keeps any text.
                        if (projectObject is ChartProperties)
                        {
                            ((ChartProperties)projectObject).BackColour = Convert.ToInt32(attribute.Value);
                        }
                        else
                        if (projectObject is Series)
                        {
                            ((Series)projectObject).BackColour = Convert.ToInt32(attribute.Value);
                        }
                        else
                        if (projectObject is Legend)
                        {
                            ((Legend)projectObject).BackColour = Convert.ToInt32(attribute.Value);
                        }
                        else
                        if (projectObject is ChartArea)
                        {
                            ((ChartArea)projectObject).BackColour = Convert.ToInt32(attribute.Value);
                        }
                        else
                        if (projectObject is ButtonQuestion)
                        {
                            ((ButtonQuestion)projectObject).BackColour = (attribute.Value);
                        }
                        break;

                    // Axis takes a border colour here, although it has no BackColour branch above.
                    // All five chart types parse the value with Convert.ToInt32.
                    case "BorderlineColour":
                        if (projectObject is ChartProperties)
                        {
                            ((ChartProperties)projectObject).BorderlineColour = Convert.ToInt32(attribute.Value);
                        }
                        else
                        if (projectObject is Series)
                        {
                            ((Series)projectObject).BorderlineColour = Convert.ToInt32(attribute.Value);
                        }
                        else
                        if (projectObject is Legend)
                        {
                            ((Legend)projectObject).BorderlineColour = Convert.ToInt32(attribute.Value);
                        }
                        else
                        if (projectObject is ChartArea)
                        {
                            ((ChartArea)projectObject).BorderlineColour = Convert.ToInt32(attribute.Value);
                        }
                        else
                        if (projectObject is Axis)
                        {
                            ((Axis)projectObject).BorderlineColour = Convert.ToInt32(attribute.Value);
                        }
                        break;

                    // The dash style goes through FastStringToInt and an unchecked cast, unlike
                    // colour and width, which use Convert.ToInt32.
                    case "BorderlineDashStyle":
                        if (projectObject is ChartProperties)
                        {
                            ((ChartProperties)projectObject).BorderlineDashStyle = (ChartBorderlineDashStyle)Functions.FastStringToInt(attribute.Value);
                        }
                        else
                        if (projectObject is Series)
                        {
                            ((Series)projectObject).BorderlineDashStyle = (ChartBorderlineDashStyle)Functions.FastStringToInt(attribute.Value);
                        }
                        else
                        if (projectObject is Legend)
                        {
                            ((Legend)projectObject).BorderlineDashStyle = (ChartBorderlineDashStyle)Functions.FastStringToInt(attribute.Value);
                        }
                        else
                        if (projectObject is ChartArea)
                        {
                            ((ChartArea)projectObject).BorderlineDashStyle = (ChartBorderlineDashStyle)Functions.FastStringToInt(attribute.Value);
                        }
                        else
                        if (projectObject is Axis)
                        {
                            ((Axis)projectObject).BorderlineDashStyle = (ChartBorderlineDashStyle)Functions.FastStringToInt(attribute.Value);
                        }
                        break;

                    // Border widths are whole numbers; "1.5" throws FormatException.
                    case "BorderlineWidth":
                        if (projectObject is ChartProperties)
                        {
                            ((ChartProperties)projectObject).BorderlineWidth = Convert.ToInt32(attribute.Value);
                        }
                        else
                        if (projectObject is Series)
                        {
                            ((Series)projectObject).BorderlineWidth = Convert.ToInt32(attribute.Value);
                        }
                        else
                        if (projectObject is Legend)
                        {
                            ((Legend)projectObject).BorderlineWidth = Convert.ToInt32(attribute.Value);
                        }
                        else
                        if (projectObject is ChartArea)
                        {
                            ((ChartArea)projectObject).BorderlineWidth = Convert.ToInt32(attribute.Value);
                        }
                        else
                        if (projectObject is Axis)
                        {
                            ((Axis)projectObject).BorderlineWidth = Convert.ToInt32(attribute.Value);
                        }
                        break;

                    // The attribute Enable3D fills Is3D on a ChartArea.
                    case "Enable3D":
                        if (projectObject is ChartArea)
                        {
                            ((ChartArea)projectObject).Is3D = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    // ChartType and DataPointLabel below are cast unchecked on a Series.
                    case "ChartType":
                        if (projectObject is Series)
                        {
                            ((Series)projectObject).ChartType = (ChartType)Functions.FastStringToInt(attribute.Value);
                        }
                        break;

                    case "DataPointLabel":
                        if (projectObject is Series)
                        {
                            ((Series)projectObject).DataPointLabel = (ChartDataPointLabel)Functions.FastStringToInt(attribute.Value);
                        }
                        break;

                    // The question guid must be valid text, and so must the two answer guids
                    // below; empty text throws FormatException.
                    case "DataQuestionGuid":
                        if (projectObject is Series)
                        {
                            ((Series)projectObject).DataQuestionGuid = new System.Guid(attribute.Value);
                        }
                        break;

                    // CategoriesAnswer and ValueAnswer are stored independently, and nothing here
                    // checks that they belong to DataQuestionGuid.
                    case "CategoriesAnswer":
                        if (projectObject is Series)
                        {
                            ((Series)projectObject).CategoriesAnswer = new System.Guid(attribute.Value);
                        }
                        break;

                    case "ValueAnswer":
                        if (projectObject is Series)
                        {
                            ((Series)projectObject).ValueAnswer = new System.Guid(attribute.Value);
                        }
                        break;

                    // Docking applies to Legend only, cast unchecked.
                    case "Docking":
                        if (projectObject is Legend)
                        {
                            ((Legend)projectObject).Docking = (Docking)Functions.FastStringToInt(attribute.Value);
                        }
                        break;

                    // Legend and Axis cast the same number to StringAlignment.
                    case "Alignment":
                        if (projectObject is Legend)
                        {
                            ((Legend)projectObject).Alignment = (StringAlignment)Functions.FastStringToInt(attribute.Value);
                        }
                        else
                        if (projectObject is Axis)
                        {
                            ((Axis)projectObject).Alignment = (StringAlignment)Functions.FastStringToInt(attribute.Value);
                        }
                        break;

                    // The three axis hide flags below are each read on their own, so hiding the
                    // title does not affect the labels.
                    case "HideTitle":
                        if (projectObject is Axis)
                        {
                            ((Axis)projectObject).HideTitle = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    case "HideLabels":
                        if (projectObject is Axis)
                        {
                            ((Axis)projectObject).HideLabels = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    case "HideFirstAndLastLabels":
                        if (projectObject is Axis)
                        {
                            ((Axis)projectObject).HideFirstAndLastLabels = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    // The style name is stored on a Placeholder as written.
                    case "StyleName":
                        if (projectObject is Placeholder)
                        {
                            ((Placeholder)projectObject).StyleName = attribute.Value;
                        }
                        break;

                    // DisplayImportOptions applies to Section only, not to Page.
                    case "DisplayImportOptions":
                        if (projectObject is Section)
                        {
                            ((Section)projectObject).DisplayImportOptions = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    // Each of the seven Show... flags from here to ShowProtectedFields toggles one
                    // RichTextQuestion option. A missing attribute leaves that option at whatever
                    // the object already holds.
                    case "ShowBullets":
                        if (projectObject is RichTextQuestion)
                        {
                            ((RichTextQuestion)projectObject).ShowBullets = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    case "ShowCopyAndPaste":
                        if (projectObject is RichTextQuestion)
                        {
                            ((RichTextQuestion)projectObject).ShowCopyAndPaste = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    case "ShowHyperlink":
                        if (projectObject is RichTextQuestion)
                        {
                            ((RichTextQuestion)projectObject).ShowHyperlink = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    case "ShowSpellCheck":
                        if (projectObject is RichTextQuestion)
                        {
                            ((RichTextQuestion)projectObject).ShowSpellCheck = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    case "ShowStyles":
                        if (projectObject is RichTextQuestion)
                        {
                            ((RichTextQuestion)projectObject).ShowStyles = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    case "ShowTables":
                        if (projectObject is RichTextQuestion)
                        {
                            ((RichTextQuestion)projectObject).ShowTables = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    case "ShowProtectedFields":
                        if (projectObject is RichTextQuestion)
                        {
                            ((RichTextQuestion)projectObject).ShowProtectedFields = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    // The number is cast unchecked to StateTransitionType on a WorkflowState.
                    case "TransitionType":
                        if (projectObject is WorkflowState)
                        {
                            ((WorkflowState)projectObject).TransitionType = (StateTransitionType)Functions.FastStringToInt(attribute.Value);
                        }
                        break;

                    // AllowCancellation applies to WorkflowState only.
                    case "AllowCancellation":
                        if (projectObject is WorkflowState)
                        {
                            ((WorkflowState)projectObject).AllowCancellation = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    // A later InitiateType overwrites the type that ExpireDateQR sets, and the
                    // number is cast unchecked.
                    case "InitiateType":
                        if (projectObject is Escalation)
                        {
                            ((Escalation)projectObject).InitialisationType = (Cybevex.Model.EscalationInitialisationType)Functions.FastStringToInt(attribute.Value);
                        }
                        break;

                    // ExpireAfter is a whole number from Convert.ToInt32, and it does not change
                    // InitialisationType.
                    case "ExpireAfter":
                        if (projectObject is Escalation)
                        {
                            ((Escalation)projectObject).ExpireAfter = Convert.ToInt32(attribute.Value);
                        }

                        break;

                    // Supplying a date reference forces the DateInAnswer initialisation. An
                    // InitiateType attribute that comes after it in the node replaces that.
                    case "ExpireDateQR":
                        // The type written here is QuestionReference, and it is set before the
                        // guid is parsed. If the guid text is malformed, FormatException is thrown
                        // after the type has already changed.
                        if (projectObject is Escalation)
                        {
                            ((Escalation)projectObject).InitialisationType = Cybevex.Model.EscalationInitialisationType.QuestionReference;
                            ((Escalation)projectObject).ExpiryDateQuestionReference = new Guid(attribute.Value);
                        }
                        break;
                    // Only the answer guid is stored; InitialisationType is left as it was.
                    case "ExpireDateAR":
                        if (projectObject is Escalation)
                        {
                            ((Escalation)projectObject).ExpiryDateAnswerReference = new System.Guid(attribute.Value);
                        }

                        break;

                    // Escalation, RecurrencePattern and WorkflowState each keep their own
                    // WorkingDays flag.
                    case "WorkingDays":
                        if (projectObject is Escalation)
                        {
                            ((Escalation)projectObject).WorkingDays = GeneralFunctions.ToBool(attribute.Value);
                        }
                        else
                        if (projectObject is Cybevex.Model.RecurrencePattern)
                        {
                            ((Cybevex.Model.RecurrencePattern)projectObject).WorkingDays = GeneralFunctions.ToBool(attribute.Value);
                        }
                        else
                        if (projectObject is WorkflowState)
                        {
                            ((WorkflowState)projectObject).WorkingDays = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    // A question reference switches the due type to DateInAnswer. DueAfter
                    // switches it to OffsetFromStart, and whichever of the two comes later wins.
                    case "DueDateQR":
                        // The due type written is QuestionReference. As in ExpireDateQR, it is set
                        // before the guid parse, so malformed text throws after the type has
                        // already changed.
                        if (projectObject is WorkflowState)
                        {
                            ((WorkflowState)projectObject).DueType = Cybevex.Model.WorkflowStateDueType.QuestionReference;
                            ((WorkflowState)projectObject).DueDateQuestionReference = new Guid(attribute.Value);
                        }
                        break;

                    // Only the answer guid is stored; DueType is left as it was.
                    case "DueDateAR":
                        if (projectObject is WorkflowState)
                        {
                            ((WorkflowState)projectObject).DueDateAnswerReference = new Guid(attribute.Value);
                        }
                        break;

                    // For example, DueAfter="5" gives OffsetFromStart with DueAfter 5.
                    case "DueAfter":
                        // The due type written is Days. The count goes through Convert.ToInt32
                        // after the type change, so "5" stores Days and 5, while "5.5" throws
                        // FormatException with the due type already switched.
                        if (projectObject is WorkflowState)
                        {
                            ((WorkflowState)projectObject).DueType = Cybevex.Model.WorkflowStateDueType.Days;
                            ((WorkflowState)projectObject).DueAfter = Convert.ToInt32(attribute.Value);
                        }
                        break;

                    // StateId must be a valid guid text on a StateTransition.
                    case "StateId":
                        if (projectObject is StateTransition)
                        {
                            ((StateTransition)projectObject).StateId = new System.Guid(attribute.Value);
                        }
                        break;

                    // SendTo and SendToType below are both cast unchecked into their own enums, so
                    // the same number may select unrelated members.
                    case "SendTo":
                        if (projectObject is StateTransition)
                        {
                            ((StateTransition)projectObject).SendTo = (StateTransitionSendTo)Functions.FastStringToInt(attribute.Value);
                        }
                        break;

                    case "SendToType":
                        if (projectObject is StateTransition)
                        {
                            ((StateTransition)projectObject).SendToType = (StateTransitionSendToType)Functions.FastStringToInt(attribute.Value);
                        }
                        break;

                    // The attributes TransQuestionReference and TransAnswerReference fill
                    // QuestionGuid and AnswerGuid on a StateTransition.
                    case "TransQuestionReference":
                        if (projectObject is StateTransition)
                        {
                            ((StateTransition)projectObject).QuestionGuid = new System.Guid(attribute.Value);
                        }
                        break;

                    case "TransAnswerReference":
                        if (projectObject is StateTransition)
                        {
                            ((StateTransition)projectObject).AnswerGuid = new System.Guid(attribute.Value);
                        }
                        break;

                    // The user and group guids below are stored independently, and both throw
                    // FormatException on empty text.
                    case "SendToUser":
                        if (projectObject is StateTransition)
                        {
                            ((StateTransition)projectObject).SendToUser = new System.Guid(attribute.Value);
                        }
                        break;

                    case "SendToGroup":
                        if (projectObject is StateTransition)
                        {
                            ((StateTransition)projectObject).SendToGroup = new System.Guid(attribute.Value);
                        }
                        break;

                    // SendToName is stored as raw text, next to the guids above.
                    case "SendToName":
                        if (projectObject is StateTransition)
                        {
                            ((StateTransition)projectObject).SendToName = attribute.Value;
                        }
                        break;

                    // Only the exact spelling SentToRestrictSearch is matched here, and it sets
                    // SendToRestrictSearch.
                    case "SentToRestrictSearch":
                        if (projectObject is StateTransition)
                        {
                            ((StateTransition)projectObject).SendToRestrictSearch = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    // The restriction group guid must be valid text. The name below is stored raw.
                    case "SendToRestrictGroup":
                        if (projectObject is StateTransition)
                        {
                            ((StateTransition)projectObject).SendToRestrictGroup = new System.Guid(attribute.Value);
                        }
                        break;

                    case "SendToRestrictName":
                        if (projectObject is StateTransition)
                        {
                            ((StateTransition)projectObject).SendToRestrictName = attribute.Value;
                        }
                        break;

                    // AllowReassign and SendEmail below are StateTransition flags read through
                    // ToBool.
                    case "AllowReassign":
                        if (projectObject is StateTransition)
                        {
                            ((StateTransition)projectObject).AllowReassign = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    case "SendEmail":
                        if (projectObject is StateTransition)
                        {
                            ((StateTransition)projectObject).SendEmail = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    // The email text and subject only go to a StateTransition read from a
                    // "Transition" element. Any other element holding a StateTransition ignores
                    // them.
                    case "EmailText":
                        // For example, a StateTransition built from an element named "State" skips
                        // the first branch, and its EmailText is stored only if the object also
                        // passes the LanguageTranslation test. EmailSubject below follows the same
                        // rule.
                        if (projectObject is StateTransition && xmlNode.Name.LocalName == "Transition")
                        {
                            ((StateTransition)projectObject).EmailText = attribute.Value;
                        }
                        else
                        if (projectObject is LanguageTranslation)
                        {
                            ((LanguageTranslation)projectObject).Translations.Add(attribute.Name.LocalName, attribute.Value);
                        }
                        break;

                    case "EmailSubject":
                        if (projectObject is StateTransition && xmlNode.Name.LocalName == "Transition")
                        {
                            ((StateTransition)projectObject).EmailSubject = attribute.Value;
                        }
                        else
                        if (projectObject is LanguageTranslation)
                        {
                            ((LanguageTranslation)projectObject).Translations.Add(attribute.Name.LocalName, attribute.Value);
                        }
                        break;

                    // ShowNextSteps, ShowSendTo and ShowComment are three independent
                    // StateTransition flags.
                    case "ShowNextSteps":
                        if (projectObject is StateTransition)
                        {
                            ((StateTransition)projectObject).ShowNextSteps = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    case "ShowSendTo":
                        if (projectObject is StateTransition)
                        {
                            ((StateTransition)projectObject).ShowSendTo = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    case "ShowComment":
                        if (projectObject is StateTransition)
                        {
                            ((StateTransition)projectObject).ShowComment = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    // The question guid here throws FormatException on bad text, while the answer
                    // guid below uses TryParse.
                    case "AnonymousRecipientNameQ":
                        if (projectObject is StateTransition)
                        {
                            ((StateTransition)projectObject).TemporaryRecipientNameQuestion = new System.Guid(attribute.Value);
                        }
                        break;

                    // Unparseable text leaves the previous answer guid in place, unlike the
                    // question guid above, which throws.
                    case "AnonymousRecipientNameA":
                        if (projectObject is StateTransition)
                        {
                            Guid answerGuid;
                            if (Guid.TryParse(attribute.Value, out answerGuid))
                            {
                                ((StateTransition)projectObject).TemporaryRecipientNameAnswer = answerGuid;
                            }
                        }
                        break;

                    // StateTransition is tested first. Otherwise a LanguageTranslation keeps the
                    // text as an entry keyed "DefaultComment".
                    case "DefaultComment":
                        if (projectObject is StateTransition)
                        {
                            ((StateTransition)projectObject).DefaultComment = attribute.Value;
                        }
                        else
                        if (projectObject is LanguageTranslation)
                        {
                            ((LanguageTranslation)projectObject).Translations.Add(attribute.Name.LocalName, attribute.Value);
                        }
                        break;

                    case "CommentMandatory":
                        if (projectObject is StateTransition)
                        {
                            ((StateTransition)projectObject).CommentMandatory = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    // PageTitle, SubmitButtonText, SubmittingText, ResponsesSubmittedText and
                    // OfflineRedirectMessage all go to the StateTransition when the object is one
                    // and otherwise to the translation entries. Unlike EmailText, they do not
                    // check the element name.
                    case "PageTitle":
                        if (projectObject is StateTransition)
                        {
                            ((StateTransition)projectObject).PageTitle = attribute.Value;
                        }
                        else
                        if (projectObject is LanguageTranslation)
                        {
                            ((LanguageTranslation)projectObject).Translations.Add(attribute.Name.LocalName, attribute.Value);
                        }
                        break;

                    case "SubmitButtonText":
                        if (projectObject is StateTransition)
                        {
                            ((StateTransition)projectObject).SubmitButtonText = attribute.Value;
                        }
                        else
                        if (projectObject is LanguageTranslation)
                        {
                            ((LanguageTranslation)projectObject).Translations.Add(attribute.Name.LocalName, attribute.Value);
                        }
                        break;

                    case "SubmittingText":
                        if (projectObject is StateTransition)
                        {
                            ((StateTransition)projectObject).SubmittingText = attribute.Value;
                        }
                        else
                        if (projectObject is LanguageTranslation)
                        {
                            ((LanguageTranslation)projectObject).Translations.Add(attribute.Name.LocalName, attribute.Value);
                        }
                        break;

                    // DownloadableDocuments is stored as one raw string, not split into a list
                    // here.
                    case "DownloadableDocuments":
                        if (projectObject is StateTransition)
                        {
                            ((StateTransition)projectObject).DownloadableDocuments = attribute.Value;
                        }
                        break;

                    // The start page guid must be valid text. Empty throws FormatException.
                    case "StartPageGuid":
                        if (projectObject is StateTransition)
                        {
                            ((StateTransition)projectObject).StartPageGuid = new System.Guid(attribute.Value);
                        }
                        break;

                    case "ResponsesSubmittedText":
                        if (projectObject is StateTransition)
                        {
                            ((StateTransition)projectObject).ResponsesSubmittedText = attribute.Value;
                        }
                        else
                        if (projectObject is LanguageTranslation)
                        {
                            ((LanguageTranslation)projectObject).Translations.Add(attribute.Name.LocalName, attribute.Value);
                        }
                        break;

                    case "OfflineRedirectMessage":
                        if (projectObject is StateTransition)
                        {
                            ((StateTransition)projectObject).OfflineRedirectMessage = attribute.Value;
                        }
                        else
                        if (projectObject is LanguageTranslation)
                        {
                            ((LanguageTranslation)projectObject).Translations.Add(attribute.Name.LocalName, attribute.Value);
                        }
                        break;

                    // RedirectToHome and PriorityExit below are StateTransition flags read through
                    // ToBool.
                    case "RedirectToHome":
                        if (projectObject is StateTransition)
                        {
                            ((StateTransition)projectObject).RedirectToHome = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    case "PriorityExit":
                        if (projectObject is StateTransition)
                        {
                            ((StateTransition)projectObject).PriorityExit = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    // This attribute applies to Action only. Section and Page use the Repeated
                    // attribute for the same idea.
                    case "IsRepeated":
                        if (projectObject is Action)
                        {
                            ((Action)projectObject).IsRepeated = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    // HasCustomDocuments applies to Action only.
                    case "HasCustomDocuments":
                        if (projectObject is Action)
                        {
                            ((Action)projectObject).HasCustomDocuments = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    // The same attribute sets Format on an ActionDocument but AttachmentFormat on
                    // a FragmentDocument.
                    case "Format":
                        if (projectObject is Cybevex.Model.ActionDocument)
                        {
                            ((Cybevex.Model.ActionDocument)projectObject).Format = (Cybevex.Model.OutputType)Functions.FastStringToInt(attribute.Value);
                        }
                        else
                        if (projectObject is FragmentDocument)
                        {
                            ((FragmentDocument)projectObject).AttachmentFormat = (Cybevex.Model.OutputType)Functions.FastStringToInt(attribute.Value);
                        }
                        break;

                    // ActionDocumentType is parsed by name, ignoring case, not by number as Format
                    // is above. An unknown name throws ArgumentException.
                    case "Type":
                        if (projectObject is Cybevex.Model.ActionDocument)
                        {
                            ((Cybevex.Model.ActionDocument)projectObject).Type = (ActionDocumentType)Enum.Parse(typeof(ActionDocumentType), attribute.Value, true);
                        }
                        break;

                    // Repeat bounds on Section and Page stay as raw strings. NumericQuestion
                    // bounds are parsed as invariant decimals, so "10.5" gives 10.5.
                    case "Maximum":
                        // For Section and Page, any text is kept, even empty or non-numeric. For
                        // NumericQuestion, decimal.Parse uses Number styles: "1,000" gives 1000
                        // and "-3" gives -3, while "1e3" and "" throw FormatException.
                        if (projectObject is Section)
                        {
                            ((Section)projectObject).MaximumRepeats = attribute.Value;
                        }
                        else
                        if (projectObject is Page)
                        {
                            ((Page)projectObject).MaximumRepeats = attribute.Value;
                        }
                        else
                        if (projectObject is NumericQuestion)
                        {
                            ((NumericQuestion)projectObject).MaximumValue = decimal.Parse(attribute.Value, CultureInfo.InvariantCulture);
                        }
                        break;

                    // Minimum and Maximum are read independently, and nothing here checks that the
                    // minimum is not above the maximum.
                    case "Minimum":
                        if (projectObject is Section)
                        {
                            ((Section)projectObject).MinimumRepeats = attribute.Value;
                        }
                        else
                        if (projectObject is Page)
                        {
                            ((Page)projectObject).MinimumRepeats = attribute.Value;
                        }
                        else
                        if (projectObject is NumericQuestion)
                        {
                            ((NumericQuestion)projectObject).MinimumValue = decimal.Parse(attribute.Value, CultureInfo.InvariantCulture);
                        }
                        break;

                    // From RepeatName through IsEditableDrivenRepeat, each repeat setting is
                    // handled the same way for Section and Page, with Section tested first.
                    case "RepeatName":
                        if (projectObject is Section)
                        {
                            ((Section)projectObject).RepeatName = attribute.Value;                            
                        }
                        else
                        if (projectObject is Page)
                        {
                            ((Page)projectObject).RepeatName = attribute.Value;
                        }
                        break;

                    case "CreateMinimum":
                        if (projectObject is Section)
                        {
                            ((Section)projectObject).CreateMinimumRepeats = GeneralFunctions.ToBool(attribute.Value);
                        }
                        else
                        if (projectObject is Page)
                        {
                            ((Page)projectObject).CreateMinimumRepeats = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    case "ShowFillDown":
                        if (projectObject is Section)
                        {
                            ((Section)projectObject).ShowFillDownButton = GeneralFunctions.ToBool(attribute.Value);
                        }
                        else
                        if (projectObject is Page)
                        {
                            ((Page)projectObject).ShowFillDownButton = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    case "DatasourceQuestionDefaultGuid":
                        if (projectObject is Section)
                        {
                            ((Section)projectObject).DatasourceQuestionDefaultGuid = new System.Guid(attribute.Value);
                        }
                        else
                        if (projectObject is Page)
                        {
                            ((Page)projectObject).DatasourceQuestionDefaultGuid = new System.Guid(attribute.Value);
                        }
                        break;

                    case "AllowSorting":
                        if (projectObject is Section)
                        {
                            ((Section)projectObject).AllowSorting = GeneralFunctions.ToBool(attribute.Value);
                        }
                        else
                        if (projectObject is Page)
                        {
                            ((Page)projectObject).AllowSorting = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    case "IsEditableDrivenRepeat":
                        if (projectObject is Section)
                        {
                            ((Section)projectObject).IsEditableDrivenRepeat = GeneralFunctions.ToBool(attribute.Value);
                        }
                        else
                        if (projectObject is Page)
                        {
                            ((Page)projectObject).IsEditableDrivenRepeat = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    // The frequency is parsed by name, ignoring case. Numeric text is also
                    // accepted by Enum.Parse, and an unknown name throws ArgumentException.
                    case "Frequency":
                        if (projectObject is Cybevex.Model.RecurrencePattern)
                        {
                            ((Cybevex.Model.RecurrencePattern)projectObject).Frequency = (Cybevex.Model.RecurrencePattern.FrequencyEnum)Enum.Parse(typeof(Cybevex.Model.RecurrencePattern.FrequencyEnum), attribute.Value, true);
                        }
                        break;

                    // Interval is a whole number from Convert.ToInt32, stored even when zero or
                    // negative.
                    case "Interval":
                        if (projectObject is Cybevex.Model.RecurrencePattern)
                        {
                            ((Cybevex.Model.RecurrencePattern)projectObject).Interval = Convert.ToInt32(attribute.Value);
                        }
                        break;

                    // Days are appended to the existing list, not replacing it, and duplicates are
                    // kept. For example, "MO,WE" adds two entries as written, without trimming.
                    case "ByDay":
                        if (projectObject is Cybevex.Model.RecurrencePattern)
                        {
                            // Split keeps empty parts, so ByDay="" adds one empty string and
                            // "MO,,WE" adds three entries, the middle one empty.
                            var days = attribute.Value.Split(new[] { ',' });
                            for (var i = 0; i < days.Length; i++)
                            {
                                var day = days[i];
                                (projectObject as Cybevex.Model.RecurrencePattern).ByDay.Add(day);
                            }
                        }
                        break;
                    // Same append rule as ByDay. Values stay as strings.
                    case "ByMonthDay":
                        if (projectObject is Cybevex.Model.RecurrencePattern)
                        {
                            // For example, ByMonthDay="1,15" appends the strings "1" and "15",
                            // with no check that they are valid days.
                            var days = attribute.Value.Split(new[] { ',' });
                            for (var i = 0; i < days.Length; i++)
                            {
                                var day = days[i];
                                (projectObject as Cybevex.Model.RecurrencePattern).ByMonthDay.Add(day);
                            }
                        }
                        break;
                    // BySetPosition is a single whole number, not a list like ByDay.
                    case "BySetPosition":
                        if (projectObject is Cybevex.Model.RecurrencePattern)
                        {
                            ((Cybevex.Model.RecurrencePattern)projectObject).BySetPosition = Convert.ToInt32(attribute.Value);
                        }
                        break;

                    // The attribute RepeatOccurences fills RepeatCount, and RepeatDays below fills
                    // RepeatDays; both are parsed with Convert.ToInt32.
                    case "RepeatOccurences":
                        if (projectObject is Cybevex.Model.RecurrencePattern)
                        {
                            ((Cybevex.Model.RecurrencePattern)projectObject).RepeatCount = Convert.ToInt32(attribute.Value);
                        }

                        break;

                    case "RepeatDays":
                        if (projectObject is Cybevex.Model.RecurrencePattern)
                        {
                            ((Cybevex.Model.RecurrencePattern)projectObject).RepeatDays = Convert.ToInt32(attribute.Value);
                        }

                        break;

                    // Unlike ExpireDateQR and DueDateQR, this sets only the guid and changes no
                    // type field.
                    case "RecurDateQR":
                        if (projectObject is Cybevex.Model.RecurrencePattern)
                        {
                            ((Cybevex.Model.RecurrencePattern)projectObject).RecurDateQuestionReference = new Guid(attribute.Value);
                        }
                        break;

                    case "RecurDateAR":
                        if (projectObject is Cybevex.Model.RecurrencePattern)
                        {
                            ((Cybevex.Model.RecurrencePattern)projectObject).RecurDateAnswerReference = new System.Guid(attribute.Value);
                        }
                        break;

                        
                    // The number is cast unchecked to BackgroundSource on an InkQuestion.
                    case "BGSource":
                        if (projectObject is InkQuestion)
                        {
                            ((InkQuestion)projectObject).BackgroundSource = (BackgroundSource)Functions.FastStringToInt(attribute.Value);
                        }
                        break;

                    case "BackgroundImage":
                        if (projectObject is InkQuestion)
                        {
                            ((InkQuestion)projectObject).BackgroundImage = attribute.Value;
                        }
                        break;

                    // BackgroundQR and BackgroundAR fill BackgroundQRQuestionGuid and
                    // BackgroundQRAnswerGuid, and both throw on empty text.
                    case "BackgroundQR":
                        if (projectObject is InkQuestion)
                        {
                            ((InkQuestion)projectObject).BackgroundQRQuestionGuid = new Guid(attribute.Value);
                        }
                        break;

                    case "BackgroundAR":
                        if (projectObject is InkQuestion)
                        {
                            ((InkQuestion)projectObject).BackgroundQRAnswerGuid = new Guid(attribute.Value);
                        }
                        break;

                    // AllowZoom applies to InkQuestion only.
                    case "AllowZoom":
                        if (projectObject is InkQuestion)
                        {
                            ((InkQuestion)projectObject).AllowZoom = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    // Thumbnail limits are whole numbers from Convert.ToInt32, while the Back...
                    // image limits are doubles.
                    case "ThumbnailMaxWidth":
                        if (projectObject is InkQuestion)
                        {
                            ((InkQuestion)projectObject).ThumbnailMaxWidth = Convert.ToInt32(attribute.Value);
                        }
                        break;

                    case "ThumbnailMaxHeight":
                        if (projectObject is InkQuestion)
                        {
                            ((InkQuestion)projectObject).ThumbnailMaxHeight = Convert.ToInt32(attribute.Value);
                        }
                        break;

                    case "IncludeBackground":
                        if (projectObject is InkQuestion)
                        {
                            ((InkQuestion)projectObject).IncludeBackground = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    case "AllowBackgroundUpload":
                        if (projectObject is InkQuestion)
                        {
                            ((InkQuestion)projectObject).AllowBackgroundUpload = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    case "ResizeBackgroundImage":
                        if (projectObject is InkQuestion)
                        {
                            ((InkQuestion)projectObject).ResizeBackgroundImage = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    // The ink colour is an integer like the chart colours, so hex text throws
                    // FormatException, unlike ButtonQuestion colours.
                    case "InkColour":
                        if (projectObject is InkQuestion)
                        {
                            ((InkQuestion)projectObject).InkColour = Convert.ToInt32(attribute.Value);
                        }
                        break;

                    case "AllowInkColourChoice":
                        if (projectObject is InkQuestion)
                        {
                            ((InkQuestion)projectObject).AllowInkColourChoice = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;


                    // RunActionWhen and ShowActionWhen below are cast to the same RunActionWhen
                    // enum, so equal numbers select the same member for running and for showing.
                    case "RunActionWhen":
                        if (projectObject is Action)
                        {
                            ((Action)projectObject).RunActionWhen = (Cybevex.Model.RunActionWhen)Functions.FastStringToInt(attribute.Value);
                        }
                        break;
                    case "ShowActionWhen":
                        if (projectObject is Action)
                        {
                            ((Action)projectObject).ShowActionWhen = (Cybevex.Model.RunActionWhen)Functions.FastStringToInt(attribute.Value);
                        }
                        break;
                    // The number is cast unchecked to SubmissionStage on an Action.
                    case "SubmissionStage":
                        if (projectObject is Action)
                        {
                            ((Action)projectObject).SubmissionStage = (Cybevex.Model.SubmissionStage)Functions.FastStringToInt(attribute.Value);
                        }
                        break;
                    // Int32.Parse throws on empty or non-numeric text.
                    case "Retries":
                        if (projectObject is Action)
                        {
                            ((Action)projectObject).Retries = Int32.Parse(attribute.Value);
                        }
                        break;
                    // Parsed the same way as Retries. Negative numbers are accepted as they stand.
                    case "RetryWait":
                        if (projectObject is Action)
                        {
                            ((Action)projectObject).RetryWait = Int32.Parse(attribute.Value);
                        }
                        break;

                    // CustomQuestionTypeId must be a valid guid text on a CustomQuestion.
                    case "CustomQuestionTypeId":
                        if (projectObject is CustomQuestion)
                        {
                            ((CustomQuestion)projectObject).CustomQuestionTypeId = new Guid(attribute.Value);
                        }
                        break;

                    // HighAccuracy applies to GeolocationQuestion only.
                    case "HighAccuracy":
                        if (projectObject is GeolocationQuestion)
                        {
                            ((GeolocationQuestion)projectObject).HighAccuracy = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    // Outside edit mode, a fragment gets its published definition fetched and
                    // loaded here. In edit mode only the guid is stored, and WizardFragment is set
                    // to null.
                    case "ProjectGuid":

                        // oldProject stays null unless a fragment is fetched and built below. That
                        // null is what WizardFragment receives in edit mode.
                        Wizard oldProject = null;

                        // The guid is parsed before any type check, so a malformed ProjectGuid
                        // throws FormatException on every object, even one that ignores this
                        // attribute.
                        var guid = new Guid(attribute.Value);

                        // The data service is resolved from the service locator for each
                        // ProjectGuid processed here. The lookup passes the controller's project
                        // group, tenant key and publisher along with the fragment guid.
                        if (!m_EditMode && projectObject is IFragment)
                        {
                            //  If it is a new question, we need to go get the fragment to bring in the configuration
                            var fragment = ServiceLocator.Current.GetInstance<IDataService>().GetProjectDefinitionByDate(m_ProjectGroupGuid, guid, m_TenantKey, m_PublishedBy);

                            // A null result means no published definition exists for this guid,
                            // and loading stops with FragmentMissingException.
                            if (fragment != null)
                            {
                                //  Set the current wizard aside while the fragment content is loaded
                                var tempWizard = m_Wizard;
                                // CreateFromProjectGroup must run with m_Wizard cleared so the
                                // fragment is built as a separate wizard. The current wizard is
                                // put back straight after, so the rest of the parse keeps writing
                                // to it.
                                m_Wizard = null;
                                // The list handed to CreateFromProjectGroup holds only the fetched
                                // definition.
                                oldProject = CreateFromProjectGroup(new List<XDocumentVersion> { fragment });
                                // The fragment inherits the host's project group, business unit
                                // and publisher, so later lookups from it resolve against the same
                                // context.
                                oldProject.ProjectGroupGuid = m_ProjectGroupGuid;
                                oldProject.BusinessUnitGuid = m_BusinessUnitGuid;
                                oldProject.PublishedBy = m_PublishedBy;
                                m_Wizard = tempWizard;
                            }
                            else
                            {
                                throw new FragmentMissingException();
                            }
                        }

                        // This runs in both modes. WizardFragment stays null when nothing was
                        // loaded above.
                        if (projectObject is IFragment)
                        {
                            ((IFragment)projectObject).ProjectGuid = guid;
                            ((IFragment)projectObject).WizardFragment = oldProject;
                        }

                        break;

                    // IsAttachment applies to FragmentDocument only.
                    case "IsAttachment":
                        if (projectObject is FragmentDocument)
                        {
                            ((FragmentDocument)projectObject).IsAttachment = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    // FragmentGuid must be a valid guid text on a FragmentReference.
                    case "FragmentGuid":
                        if (projectObject is FragmentReference)
                        {
                            ((FragmentReference)projectObject).FragmentGuid = new Guid(attribute.Value);
                        }
                        break;

                    // ParallelSectionGuid applies to Workflow only.
                    case "ParallelSectionGuid":
                        if (projectObject is Workflow)
                        {
                            ((Workflow)projectObject).ParallelSectionGuid = new Guid(attribute.Value);
                        }
                        break;

                    // Reference is stored on a ProtectedField as written.
                    case "Reference":
                        if (projectObject is ProtectedField)
                        {
                            ((ProtectedField)projectObject).Reference = attribute.Value;
                        }
                        break;

                    // Lang is stored on a LanguageTranslation as written, with no check against
                    // known languages.
                    case "Lang":
                        if (projectObject is LanguageTranslation)
                        {
                            ((LanguageTranslation)projectObject).Lang = attribute.Value;
                        }
                        break;

                    // "control|parent" splits into ControlGuid and ParentGuid. Parts after the
                    // second are ignored, and one pipe with nothing after it makes the parent
                    // parse throw.
                    case "Trans_Guid":
                        // Text with no pipe sets only ControlGuid and leaves ParentGuid as it was.
                        // Text that starts with a pipe fails on its empty first part.
                        if (projectObject is LanguageTranslation)
                        {
                            //Guid Check Parent Attribute may be pipe separated
                            if (attribute.Value.IndexOf("|") == -1)
                            {
                                ((LanguageTranslation)projectObject).ControlGuid = new Guid(attribute.Value);
                            }
                            else
                            {
                                // Once a pipe is present, Split yields at least two parts, so
                                // index 1 always exists.
                                string[] transGuids = attribute.Value.Split(new[] { '|' });
                                ((LanguageTranslation)projectObject).ControlGuid = new Guid(transGuids[0]);
                                ((LanguageTranslation)projectObject).ParentGuid = new Guid(transGuids[1]);
                            }
                        }
                        break;

                    case "Trans_Description":
                        if (projectObject is LanguageTranslation)
                        {
                            ((LanguageTranslation)projectObject).Description = attribute.Value;
                        }
                        break;

                    // These texts are stored only as translation entries; nothing else reads them
                    // here.
                    case "DefaultAnswerFileName":
                    // Each of these names adds one translation entry keyed by the attribute name.
                    // Other types ignore them.
                    case "DefaultInProgressFileName":
                    case "FinishTitle":
                    case "GenerateButtonText":
                    case "GeneratingText":
                    case "DownloadPageTitle":
                    case "InvalidProjectText":
                    case "AnonSaveHelpText":
                    case "AnonSaveEmailSubject":
                    case "AnonSaveEmailBody":
                    case "AnonSaveResumeText":
                    case "AnonReassignText":
                        if (projectObject is LanguageTranslation)
                        {
                            ((LanguageTranslation)projectObject).Translations.Add(attribute.Name.LocalName, attribute.Value);
                        }
                        break;

                    // ButtonType and ButtonSize below are cast unchecked; ButtonSize fills the
                    // Size property.
                    case "ButtonType":
                        if (projectObject is ButtonQuestion)
                        {
                            ((ButtonQuestion)projectObject).ButtonType = (Cybevex.Model.ButtonType)Functions.FastStringToInt(attribute.Value);
                        }
                        break;

                    case "Badge":
                        if (projectObject is ButtonQuestion)
                        {
                            ((ButtonQuestion)projectObject).Badge = attribute.Value;
                        }
                        break;

                    // ButtonQuestion colours are stored as the raw attribute text, so "#FF0000" is
                    // kept as written, unlike chart colours.
                    case "BackToggleColour":
                        if (projectObject is ButtonQuestion)
                        {
                            ((ButtonQuestion)projectObject).BackToggleColour = (attribute.Value);
                        }
                        break;

                    case "BackToggleColourDark":
                        if (projectObject is ButtonQuestion)
                        {
                            ((ButtonQuestion)projectObject).BackToggleColourDark = (attribute.Value);
                        }
                        break;

                    case "BackColourDark":
                        if (projectObject is ButtonQuestion)
                        {
                            ((ButtonQuestion)projectObject).BackColourDark = (attribute.Value);
                        }
                        break;

                    case "FocusRingColour":
                        if (projectObject is ButtonQuestion)
                        {
                            ((ButtonQuestion)projectObject).FocusRingColour = (attribute.Value);
                        }
                        break;

                    // The attribute ButtonSize fills Size.
                    case "ButtonSize":
                        if (projectObject is ButtonQuestion)
                        {
                            ((ButtonQuestion)projectObject).Size = (Cybevex.Model.ButtonSize)Functions.FastStringToInt(attribute.Value);
                        }
                        break;

                    case "Icon":
                        if (projectObject is ButtonQuestion)
                        {
                            ((ButtonQuestion)projectObject).Icon = attribute.Value;
                        }
                        break;

                    // LaunchUrl is stored as written and not validated here.
                    case "LaunchUrl":
                        if (projectObject is ButtonQuestion)
                        {
                            ((ButtonQuestion)projectObject).LaunchUrl = attribute.Value;
                        }
                        break;

                    case "NewTab":
                        if (projectObject is ButtonQuestion)
                        {
                            ((ButtonQuestion)projectObject).NewTab = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    // GoToPageGuid and GoToProjectGroupGuid below both throw FormatException on
                    // empty text.
                    case "GoToPageGuid":
                        if (projectObject is ButtonQuestion)
                        {
                            ((ButtonQuestion)projectObject).GoToPageGuid = new System.Guid(attribute.Value);
                        }
                        break;

                    case "GoToProjectGroupGuid":
                        if (projectObject is ButtonQuestion)
                        {
                            ((ButtonQuestion)projectObject).GoToProjectGroupGuid = new System.Guid(attribute.Value);
                        }
                        break;

                    // DisplayField is tested first. Otherwise a LanguageTranslation keeps the
                    // title as an entry keyed "ColumnTitle".
                    case "ColumnTitle":
                        if (projectObject is DisplayField)
                        {
                            ((DisplayField)projectObject).ColumnTitle = attribute.Value;
                        }
                        else
                        if (projectObject is LanguageTranslation)
                        {
                            ((LanguageTranslation)projectObject).Translations.Add(attribute.Name.LocalName, attribute.Value);
                        }
                        break;

                    // This parse is case-sensitive, unlike TextPosition and ParentType.
                    case "Link":
                        // An unknown or wrongly cased name throws ArgumentException. Numeric text
                        // is accepted even when no member has that number.
                        if (projectObject is DisplayField)
                        {
                            ((DisplayField)projectObject).Link = (LinkType)Enum.Parse(typeof(LinkType), attribute.Value);
                        }
                        break;

                    // Sortable and OperationsDropdown below are DisplayField flags read through
                    // ToBool.
                    case "Sortable":
                        if (projectObject is DisplayField)
                        {
                            ((DisplayField)projectObject).Sortable = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    case "OperationsDropdown":
                        if (projectObject is DisplayField)
                        {
                            ((DisplayField)projectObject).OperationsDropdown = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    // ResultsPerPage is a whole number from Convert.ToInt32, stored even when
                    // zero.
                    case "ResultsPerPage":
                        if (projectObject is DatasourceQuestion)
                        {
                            ((DatasourceQuestion)projectObject).ResultsPerPage = Convert.ToInt32(attribute.Value);
                        }
                        break;

                    case "SearchAll":
                        if (projectObject is DatasourceQuestion)
                        {
                            ((DatasourceQuestion)projectObject).SearchAll = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    case "LiveRefresh":
                        if (projectObject is DatasourceQuestion)
                        {
                            ((DatasourceQuestion)projectObject).LiveRefresh = GeneralFunctions.ToBool(attribute.Value);
                        }
                        break;

                    // The period is a plain int from Convert.ToInt32 and is stored even when
                    // LiveRefresh is false.
                    case "RefreshPeriod":
                        if (projectObject is DatasourceQuestion)
                        {
                            ((DatasourceQuestion)projectObject).RefreshPeriod = Convert.ToInt32(attribute.Value);
                        }
                        break;

                    // Stored directly on the question, with no LanguageTranslation branch, unlike
                    // most display texts in this switch.
                    case "NoResultsMessage":
                        if (projectObject is DatasourceQuestion)
                        {
                            ((DatasourceQuestion)projectObject).NoResultsMessage = attribute.Value;
                        }
                        break;
                }
            }
        }
    }
}
