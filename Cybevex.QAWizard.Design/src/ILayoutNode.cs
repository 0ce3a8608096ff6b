using System;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// A node in the page layout tree, identified by ObjectId.
    /// </summary>
    public interface ILayoutNode
    {
        /// <summary>
        /// The unique identifier of the question.
        /// </summary>
        Guid ObjectId { get; set; }

        /// <summary>
        /// Deep copy of the node with the provided ID's
        /// </summary>
        /// <param name="nextQuestionId"></param>
        /// <param name="nextAnswerId"></param>
        /// <param name="addQuestionsToPage"></param>
		ILayoutNode Clone(ref int nextQuestionId, ref int nextAnswerId, Page addQuestionsToPage = null);

		/// <summary>
		/// Check if the layout node is a parent for the given object
		/// </summary>
		/// <param name="childGuid"></param>
		bool HasChild(Guid childGuid);
	}
}
