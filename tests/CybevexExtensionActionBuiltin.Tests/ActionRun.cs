/*
 * Builds what a built-in action receives in tests. Properties turns a one-page, one-question form
 * written inline as template XML into a WizardSession, attaches an action with the given inputs,
 * and wraps both in ActionProperties with the given or an empty document collection. Document
 * writes bytes to a file in the test temp folder and returns a Document whose disk details point
 * at that file.
 */
using System;
using System.IO;
using Cybevex.Model;
using Cybevex.QAWizard;

namespace Cybevex.Extension.BuiltinTests
{
    /// <summary>
    /// A small form session and an action with the given inputs, as the form engine hands them to
    /// an action; documents are files read through the platform's IPlatformIO.
    /// </summary>
    internal static class ActionRun
    {
        private const string Form = "<Cybevex_TemplateFile version=\"2.5.0\"><HeaderInfo><TemplateGuid>a0000000-0000-0000-0000-000000000001</TemplateGuid>" +
            "<Name>Form</Name><TemplateTypeId>1</TemplateTypeId></HeaderInfo><WizardInfo><BookmarkGroup ID=\"1\" Guid=\"b0000000-0000-0000-0000-000000000001\" Name=\"Page\">" +
            "<Question ID=\"1\" Guid=\"c0000000-0000-0000-0000-000000000001\" Text=\"Name\" TypeId=\"7\"><Answer ID=\"1\" Guid=\"d0000000-0000-0000-0000-000000000001\" Name=\"Name\" /></Question>" +
            "<Layout><Control Guid=\"c0000000-0000-0000-0000-000000000001\" /></Layout></BookmarkGroup></WizardInfo></Cybevex_TemplateFile>";

        /// <summary>Inputs are pairs of input id and value; a value "key=>value" is a key-value input.</summary>
        public static ActionProperties Properties(DocumentCollection documents, params string[] inputs)
        {
#pragma warning disable 618
            var wizard = new WizardSession(new Cybevex.QAWizard.Design.WizardController(Guid.Empty).CreateFromXTF(Form, false), new WizardLoadProperties());
#pragma warning restore 618
            var action = new Cybevex.QAWizard.Action { ActionModel = new Cybevex.QAWizard.Design.Action { Name = "Test action" }, WizardFragment = wizard };
            // Inputs are read two at a time as id and value, so an odd count makes inputs[i + 1]
            // throw IndexOutOfRangeException.
            for (int i = 0; i < inputs.Length; i += 2)
            {
                // Splitting into at most two parts keeps any later "=>" inside the value:
                // "a=>b=>c" gives key "a" and value "b=>c", while "Alice" alone gives a null key
                // and value "Alice".
                var keyValue = inputs[i + 1].Split(new[] { "=>" }, 2, StringSplitOptions.None);
                action.ActionInputs.Add(new Cybevex.QAWizard.Design.ActionInput
                {
                    RoutingOptionGuid = Guid.NewGuid(),
                    ElementTypeId = new Guid(inputs[i]),
                    Key = keyValue.Length == 2 ? keyValue[0] : null,
                    OutputValue = keyValue[keyValue.Length - 1]
                });
            }
            // A null collection is replaced by an empty one, so the properties never carry null
            // documents.
            var properties = new ActionProperties(Guid.Empty, Guid.Empty, Guid.NewGuid(), documents ?? new DocumentCollection(), wizard, null);
            properties.Action = action;
            return properties;
        }

        public static Document Document(string name, string extension, byte[] content)
        {
            // The path comes only from name and extension, so two calls with the same pair write
            // to one file and the later content wins.
            var file = Path.Combine(TestSetup.TempFolder(), name + extension);
            File.WriteAllBytes(file, content);
            return new Document { DocumentId = Guid.NewGuid(), DisplayName = name, Extension = extension, DiskDetails = new GeneratedFile(name, file, Guid.NewGuid(), false, null, false, true) };
        }
    }
}
