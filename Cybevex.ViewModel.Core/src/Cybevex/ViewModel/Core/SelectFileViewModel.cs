/*
 * Holds the data for a file-selection view: display text, an extension and size message, a
 * request-length limit, and the fragment, question, repeat path and log identifiers. It has no
 * logic, and its auto-properties raise no change notification.
 */
using System;

using Talrarix.ViewModel;
using Cybevex.QAWizard;
using Cybevex.Model;
using Cybevex.QAWizard.Design;
using Cybevex.Common;

namespace Cybevex.ViewModel.Core
{
    public class SelectFileViewModel : ViewModelBase
    {
        public string Message { get; set; }

        public string Extension { get; set; }
        public string SizeMsg { get; set; }

        public int MaxRequestLength { get; set; }
        public Guid FragmentGuid { get; set; }
        public Guid QuestionId { get; set; }
        public string UploadType { get; set; }
        public string RepeatPath { get; set; }
        public string LogGuid { get; set; }
        public string QID { get; set; }
    }
}
