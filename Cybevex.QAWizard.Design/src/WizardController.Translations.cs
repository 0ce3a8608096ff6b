/*
 * Applies translated text from XML to the wizard held in m_Wizard and tags XML nodes for
 * translation. ApplyProjectLevelTranslations copies recognised attributes of one element onto the
 * wizard and its temporary-user save settings. ApplyTranslationProperties marks a node with the
 * element kind of its parent and an identifier read from that parent, so each translated text can
 * be matched back to the item that owns it.
 */
using System.Xml.Linq;
using Cybevex.QAWizard.Design.Resources;

namespace Cybevex.QAWizard.Design
{
    public partial class WizardController
    {
        private void ApplyProjectLevelTranslations(XElement translationElement)
        {
            // Attributes are matched on local name only, so a namespace prefix is ignored; names
            // not listed leave the wizard unchanged.
            foreach (XAttribute attribute in translationElement.Attributes())
            {
                switch (attribute.Name.LocalName)
                {
                    case "FinishTitle":
                        m_Wizard.FinishTitle = attribute.Value;
                        break;
                    case "GenerateButtonText":
                        m_Wizard.GenerateButtonText = attribute.Value;
                        break;
                    case "GeneratingText":
                        m_Wizard.GeneratingText = attribute.Value;
                        break;
                    case "DownloadPageTitle":
                        m_Wizard.DownloadPageTitle = attribute.Value;
                        break;
                    case "InvalidProjectText":
                        m_Wizard.InvalidProjectText = attribute.Value;
                        break;
                    case "OfflineRedirectMessage":
                        m_Wizard.OfflineRedirectMessage = attribute.Value;
                        break;
                    case "OnlineRedirectMessage":
                        m_Wizard.OnlineRedirectMessage = attribute.Value;
                        break;
                    case "DefaultAnswerFileName":
                        m_Wizard.DefaultAnswerFileName = attribute.Value;
                        break;
                    case "DefaultInProgressFileName":
                        m_Wizard.DefaultInProgressFileName = attribute.Value;
                        break;
                    // The Anon* attributes write into TemporaryUserSaveSettings, so that object
                    // must be non-null when any of them is present.
                    case "AnonSaveHelpText":
                        m_Wizard.TemporaryUserSaveSettings.HelpText = attribute.Value;
                        break;
                    case "AnonSaveEmailSubject":
                        m_Wizard.TemporaryUserSaveSettings.EmailSubject = attribute.Value;
                        break;
                    case "AnonSaveEmailBody":
                        m_Wizard.TemporaryUserSaveSettings.EmailBody = attribute.Value;
                        break;
                    case "AnonSaveResumeText":
                        m_Wizard.TemporaryUserSaveSettings.ResumeText = attribute.Value;
                        break;
                    case "AnonReassignText":
                        m_Wizard.TemporaryUserSaveSettings.ReassignText = attribute.Value;
                        break;
                    // One Name attribute sets both the wizard name and its project group name to
                    // the same text.
                    case "Name":
                        m_Wizard.Name = attribute.Value;
                        m_Wizard.ProjectGroupName = attribute.Value; 
                        break;
                }
            }
        }

        private void ApplyTranslationProperties(XElement xmlTraverseNode)
        {
            // The description is the parent's element name: a node under a Question element gets
            // Trans_Description "Question".
            var textId = xmlTraverseNode.Parent.Name.LocalName;
            xmlTraverseNode.SetAttributeValue("Trans_Description", textId);

            // Each parent kind keeps its identifier in a different attribute; kinds not listed get
            // only Trans_Description. The listed attribute must exist on the parent, since
            // Attribute returns null when it is missing and reading Value then throws.
            switch (textId)
            {
                case "BookmarkGroup":
                case "Question":
                case "Answer":
                case "Section":
                case "Column":
                case "TabPage":
                    xmlTraverseNode.SetAttributeValue("Trans_Guid", xmlTraverseNode.Parent.Attribute("Guid").Value);
                    break;
                case "State":
                case "Rule":
                    xmlTraverseNode.SetAttributeValue("Trans_Guid", xmlTraverseNode.Parent.Attribute("ID").Value);
                    break;
                case "Transition":
                    // The key joins the parent's StateId with the grandparent's ID using "|", so
                    // the same target reached from two different owners gets two different keys.
                    xmlTraverseNode.SetAttributeValue("Trans_Guid", xmlTraverseNode.Parent.Attribute("StateId").Value + "|" + xmlTraverseNode.Parent.Parent.Attribute("ID").Value);
                    break;
                case "HeaderInfo":
                case "CompletionInfo":
                    // Header and completion text belong to the project as a whole, so they take
                    // the wizard's ProjectGuid, written as a string by SetAttributeValue.
                    xmlTraverseNode.SetAttributeValue("Trans_Guid", m_Wizard.ProjectGuid);
                    break;
                case "EscalationInput":
                    xmlTraverseNode.SetAttributeValue("Trans_Guid", xmlTraverseNode.Parent.Attribute("EscalationInputGuid").Value);
                    break;
                case "ActionInput":
                    xmlTraverseNode.SetAttributeValue("Trans_Guid", xmlTraverseNode.Parent.Attribute("ActionInputGuid").Value);
                    break;
            }
        }
    }
}
