/*
 * Holds generated files grouped by Guid key, along with completion and success flags.
 */
using Cybevex.Model;
using System;
using System.Collections.Generic;

namespace Cybevex.Generation
{
    public class ProcessResults
    {
        public Dictionary<Guid, List<GeneratedFile>> Documents { get; set; }
        public bool IsComplete { get; set; }
        public bool IsSuccess { get; set; }

        public ProcessResults()
        {
            // A new result starts complete but not successful, and Documents stays null until it
            // is assigned.
            IsComplete = true;
        }
    }
}
