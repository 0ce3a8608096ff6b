/*
 * Describes one generated document with its project, job, owner and creation time. It also holds
 * the GeneratedFile disk details and a map of repeat indices keyed by guid.
 */
using System;
using System.Collections.Generic;

namespace Cybevex.Model
{
	[Serializable()]
    public class Document
	{
        public Guid DocumentId { get; set; }
        public string Extension { get; set; }
        public string DisplayName { get; set; }
        public GeneratedFile DiskDetails { get; set; }
        public Guid ProjectDocumentGuid { get; set; }
        public DateTime DateCreatedUtc { get; set; }
        public Guid JobId { get; set; }
        public string ProjectName { get; set; }
        public Guid UserGuid { get; set; }
        public bool ActionOnly { get; set; }
        public Dictionary<Guid, int> RepeatIndices { get; set; }
        public bool Downloadable { get; set; }
	}
}
