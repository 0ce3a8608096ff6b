/*
 * Holds the details of one generated file, all supplied through the single constructor. Every
 * property can still be set afterwards.
 */
using System;
using System.Collections.Generic;

namespace Cybevex.Model
{
    [Serializable]
    public class GeneratedFile
    {
        public GeneratedFile(string displayName, string fileName, Guid documentId,
            bool actionOnly, Dictionary<Guid, int> repeatIndices, bool attachment,
            bool downloadable)
        {
            DisplayName = displayName;
            FileName = fileName;
            DocumentId = documentId;
            ActionOnly = actionOnly;
            // The dictionary is stored as given, not copied, so later changes to the caller's
            // dictionary show up here.
            RepeatIndices = repeatIndices;
            Attachment = attachment;
            Downloadable = downloadable;
        }

        public string DisplayName { get; set; }
        public string FileName { get; set; }
        public Guid DocumentId { get; set; }
        public bool ActionOnly { get; set; }
        public Dictionary<Guid, int> RepeatIndices { get; set; }
        public bool Attachment { get; set; }
        public bool Downloadable { get; set; }
    }
}
