/*
 * Describes a fragment tied to a project by ProjectGuid, with its name, inputs, outputs, documents
 * and wizard. Outputs, Documents and Inputs are get-only, so callers edit their contents rather
 * than swap them.
 */
using System;
using System.Collections.Generic;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{
    public interface IFragment
    {
        /// <summary>
        /// Project associated with this fragment
        /// </summary>
        Guid ProjectGuid { get; set; }

        string Name {get; set;}

        List<FragmentOutput> Outputs { get; }

        List<FragmentDocument> Documents { get; }

        bool HasDocuments { get; }

        RoutingOptionCollection Inputs { get; }

        Wizard WizardFragment { get; set; }
    }
}
