/*
 * Turns the wizard's in-memory model into XElement trees: condition trees, validation rules,
 * routing rules, filters, actions and the layout hierarchy of sections, columns, tabs and fragment
 * references. The clause writers share one recursive pattern: an AllOf group becomes an "And"
 * element, an AnyOf group becomes an "Or" element, and a Comparison becomes a leaf element whose
 * name depends on the clause kind. Groups with no sub-clauses produce nothing. Condition trees
 * first pass through PurgeClauses, which rewrites SubClauses lists on the model objects in place.
 * Layout nodes recurse through CreateXtfLayoutNode and CreateXtfLayoutContainer, and
 * AddConditionsNode attaches their condition sets. Most attributes are left out when they hold a
 * default value or an empty Guid or string.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Cybevex.Model;
using System.Diagnostics.CodeAnalysis;
using Cybevex.Common;
using Cybevex.Upgrade;
using Microsoft.Practices.ServiceLocation;
using Cybevex.Upgrade.Packaging;
using Cybevex.Common.Extension;

namespace Cybevex.QAWizard.Design
{
    public partial class WizardController
    {
        /// <summary>
        /// Writes the condition set under the element name "Conditions", which is the name used for
        /// a layout node's or action's active conditions.
        /// </summary>
        private void AddConditionsNode(XElement xmlParent, Condition conds)
        {
            AddConditionsNode(xmlParent, conds, "Conditions");
        }

        /// <summary>
        /// Does nothing when the root is null or of type Basic, or when pruning leaves nothing. In
        /// those cases no empty element is written, so a missing child element means "no
        /// conditions".
        /// </summary>
        private void AddConditionsNode(XElement xmlParent, Condition conds, string nodeName)
        {
            if (conds.IsNotNull() && conds.Type != ClauseType.Basic)
            {
                List<Clause> conditions = new List<Clause>();
                conditions.Add(conds);
                // Pruning is done first so that empty And/Or groups and unsupported clause types
                // never reach CreateConditions. PurgeClauses replaces SubClauses on the model
                // objects, so the caller's condition tree is changed as a side effect.
                conditions = PurgeClauses(conditions);
                // An AllOf root whose sub-clauses are all Basic or all empty groups is pruned away
                // here, and the parent gets no element.
                if (conditions.Count > 0)
                {
                    XElement xmlConditions = new XElement(nodeName);
                    //Create conditions node.
                    CreateConditions(xmlConditions, conditions);
                    //Add condition to parent element.
                    xmlParent.Add(xmlConditions);
                }
            }
        }

        /// <summary>
        /// Returns a new list that keeps only Comparison clauses and AllOf/AnyOf groups that still
        /// hold at least one kept clause after recursive pruning. Any other clause type, such as
        /// Basic, is dropped. Example: AllOf{Comparison A, AnyOf{Basic}} comes back as AllOf{A}.
        /// The inner AnyOf prunes to an empty list and is dropped, and the outer group's SubClauses
        /// is overwritten with [A].
        /// </summary>
        private List<Clause> PurgeClauses(List<Clause> clauses)
        {
            List<Clause> result = new List<Clause>();

            foreach (Clause clause in clauses)
            {
                switch (clause.Type)
                {
                    case ClauseType.AllOf:
                    case ClauseType.AnyOf:
                        // The recursion is depth-first, so an outer group is only kept if
                        // something below it survived.
                        List<Clause> propertyClauses = PurgeClauses(clause.SubClauses);
                        if (propertyClauses.Count > 0)
                        {
                            // The pruned list replaces the original sub-clause list on the clause
                            // object itself rather than on a copy.
                            clause.SubClauses = propertyClauses;
                            result.Add(clause);
                        }
                        break;
                    case ClauseType.Comparison:
                        result.Add(clause);
                        break;
                }
            }

            return result;
        }

        /// <summary>
        /// Recursively writes each clause as "And", "Or" or "Cond", nesting children under their
        /// group element. The foreach casts every element to Condition, so every clause in the
        /// tree, including sub-clauses, must be a Condition or an InvalidCastException is thrown.
        /// </summary>
        private void CreateConditions(XElement xmlParent, List<Clause> conditions)
        {
            foreach (Condition cond in conditions)
            {
                XElement xmlConditions = null;

                switch (cond.Type)
                {
                    case ClauseType.AllOf:
                        // This guard means an empty group writes nothing, even when the list was
                        // not pruned first.
                        if (cond.SubClauses.Count > 0)
                        {
                            xmlConditions = new XElement("And");
                            CreateConditions(xmlConditions, cond.SubClauses);
                        }
                        break;
                    case ClauseType.AnyOf:
                        if (cond.SubClauses.Count > 0)
                        {
                            xmlConditions = new XElement("Or");
                            CreateConditions(xmlConditions, cond.SubClauses);
                        }
                        break;
                    case ClauseType.Comparison:
                        xmlConditions = new XElement("Cond");

                        // QID and AID are only written for non-empty Guids, so a comparison with
                        // no referenced item carries just Compare and Value.
                        if (cond.ParentItemGuid != Guid.Empty)
                        {
                            xmlConditions.Add(new XAttribute("QID", cond.ParentItemGuid));
                        }

                        if (cond.ParentAttributeGuid != Guid.Empty)
                        {
                            xmlConditions.Add(new XAttribute("AID", cond.ParentAttributeGuid));
                        }

                        // Compare and Value are always written, using the default string form of
                        // ComparisonType and CompareTo.
                        xmlConditions.Add(new XAttribute("Compare", cond.ComparisonType));
                        xmlConditions.Add(new XAttribute("Value", cond.CompareTo));

                        // Reference is treated as the implicit parent type. It is omitted here,
                        // and any other parent type is written by name.
                        if (cond.ParentType != ConditionParentType.Reference)
                        {
                            xmlConditions.Add(new XAttribute("ParentType", cond.ParentType));
                        }

                        break;
                }

                // The element is null only for clause types not handled above, or for empty
                // groups, and those are skipped.
                if (xmlConditions.IsNotNull())
                {
                    xmlParent.Add(xmlConditions);
                }
            }

        }

        /// <summary>
        /// Uses the same And/Or recursion as CreateConditions, but writes leaves as "vqRule". Every
        /// clause must be a ValidationRule, because the foreach casts each one.
        /// </summary>
        private void CreateValidationRules(XElement xmlParent, List<Clause> validationRules)
        {
            foreach (ValidationRule rule in validationRules)
            {
                XElement xmlConditions = null;

                switch (rule.Type)
                {
                    case ClauseType.AllOf:
                        if (rule.SubClauses.Count > 0)
                        {
                            xmlConditions = new XElement("And");
                            CreateValidationRules(xmlConditions, rule.SubClauses);
                        }
                        break;
                    case ClauseType.AnyOf:
                        if (rule.SubClauses.Count > 0)
                        {
                            xmlConditions = new XElement("Or");
                            CreateValidationRules(xmlConditions, rule.SubClauses);
                        }
                        break;
                    case ClauseType.Comparison:
                        xmlConditions = new XElement("vqRule");
                        // RuleType and ComparisonType are written as their integer values, not
                        // enum names. Changing the enums' numeric values would therefore change
                        // the output.
                        xmlConditions.Add(new XAttribute("RuleType", (int)rule.RuleType));
                        xmlConditions.Add(new XAttribute("ComparisonType", (int)rule.ComparisonType));
                        xmlConditions.Add(new XAttribute("Expression", rule.Expression));
                        // AID is only written when QID is also present. An answer Guid without a
                        // question Guid is dropped.
                        if (rule.QuestionGuid != Guid.Empty)
                        {
                            xmlConditions.Add(new XAttribute("QID", rule.QuestionGuid));

                            if (rule.AnswerGuid != Guid.Empty)
                            {
                                xmlConditions.Add(new XAttribute("AID", rule.AnswerGuid));
                            }
                        }

                        break;
                }

                if (xmlConditions.IsNotNull())
                {
                    xmlParent.Add(xmlConditions);
                }
            }
        }

        /// <summary>
        /// Uses the same And/Or recursion again, with leaves written as "alRule". Each clause is
        /// cast to Rule.
        /// </summary>
        private void CreateRules(XElement xmlParent, List<Clause> rules)
        {
            foreach (Rule cond in rules)
            {
                XElement xmlConditions = null;

                switch (cond.Type)
                {
                    case ClauseType.AllOf:
                        if (cond.SubClauses.Count > 0)
                        {
                            xmlConditions = new XElement("And");
                            CreateRules(xmlConditions, cond.SubClauses);
                        }
                        break;
                    case ClauseType.AnyOf:
                        if (cond.SubClauses.Count > 0)
                        {
                            xmlConditions = new XElement("Or");
                            CreateRules(xmlConditions, cond.SubClauses);
                        }
                        break;
                    case ClauseType.Comparison:
                        xmlConditions = new XElement("alRule");
                        
                        if (cond.ParentItemGuid != Guid.Empty)
                        {
                            xmlConditions.Add(new XAttribute("QID", cond.ParentItemGuid));
                        }

                        if (cond.ParentAttributeGuid != Guid.Empty)
                        {
                            xmlConditions.Add(new XAttribute("AID", cond.ParentAttributeGuid));
                        }

                        // Compare is written in its default string form, unlike the integer
                        // ComparisonType used for vqRule and Filter leaves.
                        xmlConditions.Add(new XAttribute("Compare", cond.ComparisonType));
                        xmlConditions.Add(new XAttribute("Value", cond.CompareTo));
                        // Unlike "Cond", ParentType is always written here, including when it is
                        // Reference.
                        xmlConditions.Add(new XAttribute("ParentType", cond.ParentType));

                        // Formula is written only when it is non-empty.
                        if (!string.IsNullOrEmpty(cond.Formula))
                        {
                            xmlConditions.Add(new XAttribute("Formula", cond.Formula));
                        }
                        // RepChoice is written only for repeated rules, as the integer value of
                        // EveryOrOneOf in string form. NotRepeated is the default and is omitted.
                        if(cond.EveryOrOneOf != RepeaterChoice.NotRepeated)
                        {
                            xmlConditions.Add(new XAttribute("RepChoice", ((int) cond.EveryOrOneOf).ToString()));
                        }

                        break;
                }

                if (xmlConditions.IsNotNull())
                {
                    xmlParent.Add(xmlConditions);
                }
            }
        }

        /// <summary>
        /// Uses the same And/Or recursion, with leaves written as "Filter". Each clause is cast to
        /// Filter. The parent side of a leaf comes from exactly one of three sources, chosen by
        /// ParentType.
        /// </summary>
        private void CreateFilters(XElement xmlParent, List<Clause> filters)
        {
            foreach (Filter filter in filters)
            {
                XElement xmlConditions = null;

                switch (filter.Type)
                {
                    case ClauseType.AllOf:
                        if (filter.SubClauses.Count > 0)
                        {
                            xmlConditions = new XElement("And");
                            CreateFilters(xmlConditions, filter.SubClauses);
                        }
                        break;
                    case ClauseType.AnyOf:
                        if (filter.SubClauses.Count > 0)
                        {
                            xmlConditions = new XElement("Or");
                            CreateFilters(xmlConditions, filter.SubClauses);
                        }
                        break;
                    case ClauseType.Comparison:
                        xmlConditions = new XElement("Filter");
                        if (!string.IsNullOrEmpty(filter.FieldName))
                        {
                            xmlConditions.Add(new XAttribute("ChildField", filter.FieldName));
                        }
                        // ComparisonType is written as the integer value of the enum, in string
                        // form.
                        xmlConditions.Add(new XAttribute("ComparisonType", ((int)filter.ComparisonType).ToString()));

                        // Reference is the implied default and is left out, as it is for "Cond".
                        if (filter.ParentType != FilterParentType.Reference)
                        {
                            xmlConditions.Add(new XAttribute("ParentType", filter.ParentType));
                        }

                        // Constant writes only ConstantValue. Input writes only the parent
                        // question Guid. Every other parent type writes parent references only
                        // when ParentItemGuid is set.
                        if (filter.ParentType == FilterParentType.Constant)
                        {
                            xmlConditions.Add(new XAttribute("ConstantValue", filter.ConstantValue));
                        }
                        else if (filter.ParentType == FilterParentType.Input)
                        {
                            // For Input, the question Guid is written even when it is Guid.Empty.
                            // There is no empty check on this branch.
                            xmlConditions.Add(new XAttribute("ParentQuestionGuid", filter.ParentItemGuid));
                        }
                        else if (filter.ParentItemGuid != Guid.Empty)
                        {
                            // A non-Constant, non-Input filter with an empty ParentItemGuid gets
                            // no parent attributes at all.
                            xmlConditions.Add(new XAttribute("ParentQuestionGuid", filter.ParentItemGuid));
                            // The answer Guid takes precedence. ParentFieldName is only written
                            // when no answer Guid is set, so the two are never written together.
                            if (filter.ParentAttributeGuid != Guid.Empty)
                            {
                                xmlConditions.Add(new XAttribute("ParentAnswerGuid", filter.ParentAttributeGuid));
                            }
                            else if (!string.IsNullOrEmpty(filter.ParentFieldName))
                            {
                                xmlConditions.Add(new XAttribute("ParentFieldName", filter.ParentFieldName));
                            }

                            // IsAggregate is only written on this branch. It is not written for
                            // Constant or Input filters, even if the flag is set.
                            if (filter.IsAggregate)
                            {
                                xmlConditions.Add(new XAttribute("IsAggregate", "1"));
                            }
                        }

                        break;
                }

                if (xmlConditions.IsNotNull())
                {
                    xmlParent.Add(xmlConditions);
                }
            }
        }

        /// <summary>
        /// Writes each action as an "Action" element. Repeated child actions are written
        /// recursively inside their parent. Child elements appear in this order: nested actions,
        /// then ActionInput entries, then Document entries, then the conditions element.
        /// </summary>
        private void CreateActions(XElement xmlParent, List<Action> actions)
        {
            foreach (Action action in actions)
            {
                XElement xmlAction = new XElement("Action");

                xmlAction.Add(new XAttribute("ID", action.ActionGuid));
                xmlAction.Add(new XAttribute("Name", action.Name));
                // TypeId comes from the routing type's RoutingTypeId, not from the action itself.
                xmlAction.Add(new XAttribute("TypeId", action.Type.RoutingTypeId));

                // Always is the default for RunActionWhen and ShowActionWhen, and Finish is the
                // default for SubmissionStage. Only non-default values are written, as integers.
                if (action.RunActionWhen != RunActionWhen.Always)
                {
                    xmlAction.Add(new XAttribute("RunActionWhen", (int)action.RunActionWhen));
                }

                if (action.ShowActionWhen != RunActionWhen.Always)
                {
                    xmlAction.Add(new XAttribute("ShowActionWhen", (int)action.ShowActionWhen));
                }

                if (action.SubmissionStage != SubmissionStage.Finish)
                {
                    xmlAction.Add(new XAttribute("SubmissionStage", (int)action.SubmissionStage));
                }

                // Retries and RetryWait are written as a pair, and only when HasRetries is true.
                if (action.HasRetries)
                {
                    xmlAction.Add(new XAttribute("Retries", action.Retries));
                    xmlAction.Add(new XAttribute("RetryWait", action.RetryWait));
                }

                // RepeatSource and nested child actions are only written when the action has a
                // non-empty RepeaterGuid. A repeated action without one gets IsRepeated="1" and
                // nothing else, and its Children are not written.
                if (action.IsRepeated)
                {
                    xmlAction.Add(new XAttribute("IsRepeated", "1"));
                    if (action.RepeaterGuid != Guid.Empty)
                    {
                        xmlAction.Add(new XAttribute("RepeatSource", action.RepeaterGuid));

                        if (action.Children.Count > 0)
                        {
                            CreateActions(xmlAction, action.Children);
                        }
                    }
                }

                // Each routing option becomes one ActionInput element. Its Guid, element type id
                // and integer source type are always present. The question, answer, field name,
                // fixed value and key are written only when they are set.
                foreach (RoutingOption routingOption in action.ActionInputs)
                {
                    XElement xmlInput = new XElement("ActionInput");

                    xmlInput.Add(new XAttribute("ActionInputGuid", routingOption.RoutingOptionGuid));
                    xmlInput.Add(new XAttribute("ActionAttributeId", routingOption.ElementTypeId));
                    xmlInput.Add(new XAttribute("ActionAttributeSourceTypeId", (int)routingOption.SourceType));

                    if (routingOption.QuestionGuid != Guid.Empty)
                    {
                        xmlInput.Add(new XAttribute("ActionAttributeQuestionGuid", routingOption.QuestionGuid));
                    }

                    if (routingOption.AnswerGuid != Guid.Empty)
                    {
                        xmlInput.Add(new XAttribute("ActionAttributeAnswerGuid", routingOption.AnswerGuid));
                    }

                    if (!string.IsNullOrEmpty(routingOption.FieldName))
                    {
                        xmlInput.Add(new XAttribute("ActionAttributeFieldName", routingOption.FieldName));
                    }

                    if (!string.IsNullOrEmpty(routingOption.FixedValue))
                    {
                        xmlInput.Add(new XAttribute("ActionAttributeFixedValue", routingOption.FixedValue));
                    }

                    if (!string.IsNullOrEmpty(routingOption.Key))
                    {
                        xmlInput.Add(new XAttribute("ActionAttributeKey", routingOption.Key));
                    }

                    //Add value/reference to action.
                    xmlAction.Add(xmlInput);
                }

                // Documents are only written when HasCustomDocuments is true, even if
                // CustomDocuments has entries.
                if (action.HasCustomDocuments)
                {
                    xmlAction.Add(new XAttribute("HasCustomDocuments", "1"));
                    foreach (Cybevex.Model.ActionDocument document in action.CustomDocuments)
                    {
                        XElement xmlDocument = new XElement("Document");
                        xmlDocument.Add(new XAttribute("DocumentGuid", document.DocumentGuid));
                        xmlDocument.Add(new XAttribute("Type", document.Type));

                        // Pdf is the implied default format. Any other format is written as its
                        // integer value.
                        if (document.Format != OutputType.Pdf)
                        {
                            xmlDocument.Add(new XAttribute("Format", ((int)document.Format).ToString()));
                        }

                        xmlAction.Add(xmlDocument);
                    }
                }
                
                // Conditions are pruned and written by AddConditionsNode. Nothing is added when
                // the action has none or all are pruned away.
                AddConditionsNode(xmlAction, action.Conditions);

                //Add action to parent element.
                xmlParent.Add(xmlAction);
            }

        }

        /// <summary>
        /// Marks a data-source question as a merge source when its data object, looked up through
        /// IDataService, has MergeSource set. Edit mode, QA repeaters and questions with no data
        /// object Guid are skipped.
        /// </summary>
        private void LoadDatasource(DatasourceQuestion source)
        {
            if (!m_EditMode && !source.IsQARepeater && source.DataObjectGuid != Guid.Empty)
            {
                var model = ServiceLocator.Current.GetInstance<IDataService>();
                var dataObject = model.GetDataObject(source.DataObjectGuid);
                // The flag is only ever set to true, never cleared. A question already marked
                // stays marked even if the data object is missing or no longer a merge source.
                if (dataObject.IsNotNull() && dataObject.MergeSource)
                {
                    source.IsMergeSource = true;
                }
            }
        }

        /// <summary>
        /// Wraps the serialized children of a container in a "Layout" element, in the order given
        /// by Children.
        /// </summary>
        private XElement CreateXtfLayoutContainer(IContainer node, XDocument xmlDom, bool multiDoc)
        {
            XElement xmlContainer = new XElement("Layout");
            foreach (var child in node.Children)
            {
                xmlContainer.Add(CreateXtfLayoutNode(child, xmlDom, multiDoc));
            }

            return xmlContainer;
        }

        /// <summary>
        /// Serializes one layout node and its subtree. Type tests run in a fixed order, and each
        /// one writes the node-specific attributes followed by its condition sets. Child nodes are
        /// appended last, so condition elements come before them.
        /// </summary>
        private XElement CreateXtfLayoutNode(ILayoutNode node, XDocument xmlDom, bool multiDoc)
        {
            XElement xmlNode = null;
            if (node is Question)
            {
                xmlNode = new XElement("Control");
                // A question is written only as a "Control" reference by Guid. Its definition is
                // not written here.
                xmlNode.Add(new XAttribute("Guid", ((Question)node).QuestionGuid));
            }
            else if (node is Section)
            {
                xmlNode = new XElement("Section");
                xmlNode.Add(new XAttribute("Guid", ((Section)node).SectionGuid));

                if (!string.IsNullOrEmpty(((Section)node).Title))
                {
                    xmlNode.Add(new XAttribute("Title", ((Section)node).Title));
                }
                if (!string.IsNullOrEmpty(((Section)node).Description))
                {
                    xmlNode.Add(new XAttribute("Description", ((Section)node).Description));
                }

                // DisplayImportOptions is always written, using the bool's string form.
                xmlNode.Add(new XAttribute("DisplayImportOptions", ((Section)node).DisplayImportOptions.ToString()));

                if (!string.IsNullOrEmpty(((Section)node).CssStyle))
                {
                    xmlNode.Add(new XAttribute("CssClass", ((Section)node).CssStyle));
                }

                // All repeat settings are written only for repeated sections. Minimum, Maximum and
                // RepeatName are kept as the strings the model holds.
                if (((Section)node).IsRepeated)
                {
                    xmlNode.Add(new XAttribute("Repeated", "True"));
                    if (!string.IsNullOrEmpty(((Section)node).MaximumRepeats))
                    {
                        xmlNode.Add(new XAttribute("Maximum", ((Section)node).MaximumRepeats));
                    }
                    if (!string.IsNullOrEmpty(((Section)node).MinimumRepeats))
                    {
                        xmlNode.Add(new XAttribute("Minimum", ((Section)node).MinimumRepeats));
                    }
                    if (!string.IsNullOrEmpty(((Section)node).RepeatName))
                    {
                        xmlNode.Add(new XAttribute("RepeatName", ((Section)node).RepeatName));
                    }
                    if (((Section)node).CreateMinimumRepeats)
                    {
                        xmlNode.Add(new XAttribute("CreateMinimum", "True"));
                    }
                    if (((Section)node).AllowSorting)
                    {
                        xmlNode.Add(new XAttribute("AllowSorting", "True"));
                    }
                    // A section driven by a data-source question always gets ShowFillDown="False",
                    // whatever ShowFillDownButton says. IsEditableDrivenRepeat is only written
                    // when it is false.
                    if (((Section)node).DatasourceQuestionDefaultGuid != Guid.Empty)
                    {
                        xmlNode.Add(new XAttribute("DatasourceQuestionDefaultGuid", ((Section)node).DatasourceQuestionDefaultGuid));
                        xmlNode.Add(new XAttribute("ShowFillDown", "False"));
                        if (!((Section)node).IsEditableDrivenRepeat)
                        {
                            xmlNode.Add(new XAttribute("IsEditableDrivenRepeat", "False"));
                        }
                    }
                    else if (!((Section)node).ShowFillDownButton)
                    {
                        xmlNode.Add(new XAttribute("ShowFillDown", "False"));
                    }

                    // A document repeat source writes RepeatSource="1" and skips its repeat
                    // placeholders. Placeholders are only written for sections that are not the
                    // repeat source.
                    if (((Section)node).IsDocumentRepeatSource)
                    {
                        xmlNode.Add(new XAttribute("RepeatSource", "1"));
                    }
                    else if (((Section)node).RepeatPlaceholders.Count > 0)
                    {
                        CreateRepeatPlaceholders(xmlNode, ((Section)node).RepeatPlaceholders);
                    }
                }

                // The three condition sets go under "Conditions", "VisibleConditions" and
                // "EditableConditions".
                AddConditionsNode(xmlNode, ((Section)node).ActiveConditions);
                AddConditionsNode(xmlNode, ((Section)node).VisibleConditions, "VisibleConditions");
                AddConditionsNode(xmlNode, ((Section)node).EditableConditions, "EditableConditions");
                // Repeat conditions are only written for repeated sections.
                if (((Section)node).IsRepeated)
                {
                    AddConditionsNode(xmlNode, ((Section)node).RepeatConditions, "RepeatConditions");
                }
            }
            else if (node is Column)
            {
                xmlNode = new XElement("Column");

                xmlNode.Add(new XAttribute("Guid", ((Column)node).ColumnGuid));

                if (!string.IsNullOrEmpty(((Column)node).Title))
                {
                    xmlNode.Add(new XAttribute("Title", ((Column)node).Title));
                }
                if (!string.IsNullOrEmpty(((Column)node).HelpText))
                {
                    xmlNode.Add(new XAttribute("HelpText", ((Column)node).HelpText));
                }
                // WidthType and Width are written only when Width is positive. WidthType is
                // written as the enum member's name, not its number.
                if (((Column)node).Width > 0)
                {
                    xmlNode.Add(new XAttribute("WidthType", Enum.GetName(typeof(WidthType), ((Column)node).WidthType)));
                    xmlNode.Add(new XAttribute("Width", ((Column)node).Width.ToString()));
                }

                if (((Column)node).GroupBy)
                {
                    xmlNode.Add(new XAttribute("GroupBy", "True"));
                }

                if (!string.IsNullOrEmpty(((Column)node).CssStyle))
                {
                    xmlNode.Add(new XAttribute("CssClass", ((Column)node).CssStyle));
                }

                AddConditionsNode(xmlNode, ((Column)node).ActiveConditions);
                AddConditionsNode(xmlNode, ((Column)node).VisibleConditions, "VisibleConditions");
                AddConditionsNode(xmlNode, ((Column)node).EditableConditions, "EditableConditions");
            }
            else if (node is TabGroup)
            {
                TabGroup group = (TabGroup)node;
                xmlNode = new XElement("TabGroup");

                xmlNode.Add(new XAttribute("Guid", group.TabGroupGuid));
                // Classic is the implied default display type. Any other type is written as its
                // integer value.
                if (group.DisplayType != TabGroupDisplayType.Classic)
                {
                    xmlNode.Add(new XAttribute("DisplayType", ((int)group.DisplayType).ToString()));
                }
                if (!string.IsNullOrEmpty(group.CssStyle))
                {
                    xmlNode.Add(new XAttribute("CssClass", group.CssStyle));
                }

                AddConditionsNode(xmlNode, group.ActiveConditions);
                AddConditionsNode(xmlNode, group.VisibleConditions, "VisibleConditions");
                AddConditionsNode(xmlNode, group.EditableConditions, "EditableConditions");
            }
            else if (node is TabPage)
            {
                xmlNode = new XElement("TabPage");

                xmlNode.Add(new XAttribute("Guid", ((TabPage)node).TabPageGuid));
                if (!string.IsNullOrEmpty(((TabPage)node).Title))
                {
                    xmlNode.Add(new XAttribute("Title", ((TabPage)node).Title));
                }
                if (!string.IsNullOrEmpty(((TabPage)node).CssStyle))
                {
                    xmlNode.Add(new XAttribute("CssClass", ((TabPage)node).CssStyle));
                }

                AddConditionsNode(xmlNode, ((TabPage)node).ActiveConditions);
                AddConditionsNode(xmlNode, ((TabPage)node).VisibleConditions, "VisibleConditions");
                AddConditionsNode(xmlNode, ((TabPage)node).EditableConditions, "EditableConditions");

            }
            else if (node is FragmentReference)
            {
                xmlNode = new XElement("Fragment");

                xmlNode.Add(new XAttribute("ProjectGuid", ((FragmentReference)node).ProjectGuid));
                xmlNode.Add(new XAttribute("Name", ((FragmentReference)node).Name));
                xmlNode.Add(new XAttribute("FragmentGuid", ((FragmentReference)node).FragmentGuid));

                AddConditionsNode(xmlNode, ((FragmentReference)node).ActiveConditions);
                AddConditionsNode(xmlNode, ((FragmentReference)node).VisibleConditions, "VisibleConditions");
                AddConditionsNode(xmlNode, ((FragmentReference)node).EditableConditions, "EditableConditions");
                // Fragment inputs, documents and outputs are written by helpers. The documents and
                // outputs helpers also take the multiDoc flag.
                AddFragmentInputsNode(xmlNode, ((FragmentReference)node).Inputs);
                AddFragmentDocumentsNode(xmlNode, ((FragmentReference)node).Documents, multiDoc);
                AddFragmentOutputsNode(xmlNode, ((FragmentReference)node).Outputs, multiDoc);
            }

            // Sections and tab groups get their children appended directly. Any other container
            // gets them wrapped in a "Layout" element built by CreateXtfLayoutContainer.
            if (node is Section || node is TabGroup)
            {
                foreach (var child in ((IContainer)node).Children)
                {
                    xmlNode.Add(CreateXtfLayoutNode(child, xmlDom, multiDoc));
                }
            }
            else if (node is IContainer)
            {
                xmlNode.Add(CreateXtfLayoutContainer((IContainer)node, xmlDom, multiDoc));
            }

            return xmlNode;
        }

        /// <summary>
        /// Copies the project group's run-time options, looked up through IDataService by Guid,
        /// onto the primary wizard.
        /// </summary>
        private void SetOptions(Wizard primaryWizard, Guid projectGroupGuid)
        {
            var wizardService = ServiceLocator.Current.GetInstance<IDataService>();
            var group = wizardService.GetProjectGroup(projectGroupGuid);
            primaryWizard.SetProjectGroupId(group.ProjectGroupId);
            primaryWizard.AllowPreview = group.AllowPreview;
            primaryWizard.EnforceValidation = group.EnforceValidation;
            primaryWizard.HideNavigationPane = group.HideNavigationPane;
            primaryWizard.AllowSave = group.AllowSave;
            // When the group requires a matching project version, PublishedBy is left as it
            // already is on the wizard.
            if (!group.MatchProjectVersion)
            {
                //Allow any version of the project to be run
                primaryWizard.PublishedBy = DateTime.MaxValue;
            }
        }
    }
}
