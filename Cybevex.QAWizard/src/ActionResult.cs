using System;
using System.Linq;
using System.Collections.Generic;
using Cybevex.Model;
using Cybevex.QAWizard.Design;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Represents the result of an action
    /// </summary>
    [Serializable()]
    public class ActionResult
    {
        /// <summary>
        /// Gets or sets the result type of the action
        /// </summary>
        /// <value>The action result type</value>
        public Design.ActionResultType Result { get; set; }
        /// <summary>
        /// Gets or sets the list of output values
        /// </summary>
        /// <value>The list of output parameters from the action execution</value>
        public List<ActionOutput> Outputs { get; set; }
        /// <summary>
        /// Gets or sets a value indicating whether the execution of the 
        /// action should be retried
        /// </summary>
        /// <value>A value indicating that the execution for this action should be retried</value>
        public bool AllowRetry { get; set; }
        
        /// <summary>
        /// Gets or sets the documents.
        /// </summary>
        /// <value>The documents.</value>
        public List<ActionDocument> Documents { get; set; }

        /// <summary>
        /// A new result defaults to a retryable failure with empty output and document lists.
        /// Deserialization relies on Outputs already existing.
        /// </summary>
        public ActionResult()
        {
            Result = ActionResultType.Fail;
            Outputs = new List<ActionOutput>();
            Documents = new List<ActionDocument>();
            AllowRetry = true;
        }
    }
}
