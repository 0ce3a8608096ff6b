/*
 * Outcome of an import: a success flag, a failure kind, a project Guid and string parameters for
 * the failure message.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public class ImportResults
    {
        public bool IsSuccess { get; set; }
        public ImportFailure FailureType { get; set; }
        public Guid ProjectGuid { get; set; }
        public string[] FailureMsgParameters { get; set; }
    }
}
