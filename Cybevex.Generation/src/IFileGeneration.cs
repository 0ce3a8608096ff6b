/*
 * Declares what each template-format generator supplies: a mail-merge flag, an asynchronous call
 * producing the files for one document template from the wizard responses, and a merge of files
 * already generated for a fragment into a returned list.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Cybevex.Model;
using Cybevex.QAWizard;
using Action = Cybevex.QAWizard.Action;
using DocumentTemplate = Cybevex.QAWizard.DocumentTemplate;

namespace Cybevex.Generation
{
    /// <summary>
    /// A generator for one template format, as ProjectGeneration picks and disposes it.
    /// </summary>
    internal interface IFileGeneration : IDisposable
    {
        bool MailMerge { get; set; }

        Task<List<GeneratedFile>> GenerateFilesAsync(WizardFragment wizardResponses, DocumentTemplate doc, Dictionary<Guid, GroupOutputCollection> formatOutputs, bool updateDocumentFields, string displayName, Guid jobGuid, List<Action> actionList, bool mergeDocuments, GenerationType genType, Dictionary<Guid, List<GeneratedFile>> fragmentResults, Dictionary<Guid, List<GeneratedFile>> createdDocuments, bool downloadable);

        List<GeneratedFile> MergeFiles(WizardFragment fragment, List<GeneratedFile> saveFileNames, Dictionary<Guid, GroupOutputCollection> formatOutputs, List<Action> actionList, Guid fileGuid, bool downloadable);
    }
}
