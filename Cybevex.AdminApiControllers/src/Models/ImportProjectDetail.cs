/*
 * Holds the input for a project import: the projects to bring in by id and name, flags for what
 * may be overwritten, a comment, a byte payload and a target folder name.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Cybevex.AdminApiControllers.Models
{
    public class ImportProject
    {
        public Guid Id { get; set; }
        public string Name { get; set; }
    }

    public class ImportProjectDetail
    {
        [MinLength(0)]
        public string Comment { get; set; }

        public bool OverwriteProjects { get; set; }
        public bool OverwriteContentItems { get; set; }
        public bool OverwriteProjectNames { get; set; }

        public List<ImportProject> Projects { get; set; }
        public byte[] IxPkg { get; set; }

        /// <summary>
        /// Matches the 50-character folder name limit that the publish folder endpoints enforce.
        /// </summary>
        [StringLength(50)]
        public string FolderName { get; set; }
    }
}
