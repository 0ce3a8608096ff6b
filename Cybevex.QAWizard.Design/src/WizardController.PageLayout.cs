/*
 * Tidies a wizard's pages and layout trees and reads XML attributes into a map. PruneEmpty walks
 * m_Wizard.Pages, dropping unanswered non-validator questions from both a page's Questions list
 * and the layout list that FindLayout finds holding them, then drops pages left empty. SetLayout
 * gives a page with no layout its questions as top-level children.
 */
using Cybevex.Model;
using System.Linq;
using System.Xml.Linq;
using System.Collections.Generic;


namespace Cybevex.QAWizard.Design
{  
    public partial class WizardController
    {
        /// <summary>
        /// For a HeaderInfo element the map holds only "Name", from the first descendant so named,
        /// and First throws if there is none. For other elements a repeated attribute name keeps
        /// its first value.
        /// </summary>
        private Dictionary<string, string> ExtractAttributes(XElement parent)
        {
            Dictionary<string, string> attributes = new Dictionary<string, string>();

            if (parent.Name.ToString() == "HeaderInfo")
            {
                attributes.Add("Name", parent.Descendants().First(d => d.Name.ToString() == "Name").Value);
            }
            else 
            { 
                foreach (var attr in parent.Attributes())
                {
                    if (!attributes.ContainsKey(attr.Name.ToString()))
                    {
                        attributes.Add(attr.Name.ToString(), attr.Value.ToString());
                    }
                }
            }
            return attributes;
        }
        private void PruneEmpty()
        {
            // Delete empty pages
            for (var page = m_Wizard.Pages.Count - 1; page >= 0; page--)
            {
                // Pages and questions are walked from the end, so RemoveAt never shifts an index
                // still to be visited.
                Page thisPage = m_Wizard.Pages[page];

                for (var question = thisPage.Questions.Count - 1; question >= 0; question--)
                {
                    Question thisQuestion = thisPage.Questions[question];
                    if (thisQuestion.Answers.Count == 0 && thisQuestion.QuestionTypeID !=
                        QuestionType.QuestionTypeEnum.Validator)
                    {
                        thisPage.Questions.RemoveAt(question);

                        // A question that is not in the layout tree is removed only from
                        // Questions.
                        FindLayout(thisPage.Children, thisQuestion)?.Remove(thisQuestion);
                    }
                }
              
                // A page with no questions survives if it is a FragmentPage, the project is a
                // Dashboard or Layout, or the page holds a FragmentReference.
                if (!(thisPage is FragmentPage) && thisPage.Questions.Count == 0 && 
                    m_Wizard.TypeId != Model.ProjectType.Dashboard && 
                    m_Wizard.TypeId != Model.ProjectType.Layout && 
                    !m_Wizard.GetChildrenOfType<FragmentReference>(thisPage).Any())
                {
                    m_Wizard.Pages.RemoveAt(page);
                }
            }
        }

        private void SetLayout()
        {
            // Design pages don't store layout so lay out all top level items in this case
            foreach (Page page in m_Wizard.Pages)
            {
                // A page with even one layout child keeps that layout unchanged.
                if (page.Children.Count == 0 && page.Questions.Count > 0)
                {
                    foreach (Question question in page.Questions)
                    {
                        page.Children.Add(question);
                    }
                }
            }
        }

        /// <summary>
        /// Depth-first search returning the list that directly holds the question, so Remove acts
        /// at the right nesting level, or null if absent.
        /// </summary>
        private IList<ILayoutNode> FindLayout(IList<ILayoutNode> findContainer, Question findQuestion)
        {
            foreach (ILayoutNode item in findContainer)
            {
                if (item == findQuestion)
                {
                    return findContainer;
                }

                if (item is IContainer)
                {
                    var childLayout = FindLayout((item as IContainer).Children, findQuestion);
                    if (childLayout != null)
                    {
                        return childLayout;
                    }
                }
            }
            return null;
        }
    }
}
