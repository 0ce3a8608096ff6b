using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Xml.Linq;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Interface representing an object which may be laid out on a page and contain children.
    /// </summary>
    public interface ILayoutNode
    {
        /// <summary>
        /// Identity of this node; clones are handed their own parent and repeat parent.
        /// </summary>
        Guid ObjectId { get; set; }

        /// <summary>
        /// The layout parent of this item.
        /// </summary>
        IContainer LayoutParent { get; set; }

        /// <summary>
        /// The first ancestor of this item that is a repeatable object.
        /// </summary>
        RepeatRow LayoutRepeatParent { get; set; }

        /// <summary>
        /// Returns true if this object (and its ancestors) are visible (were visible last validation, or always).
        /// </summary>
        bool IsVisible { get; }

        /// <summary>
        /// Returns true if this object and its ancestors wish to be visible.
        /// </summary>
        bool IsVisibleDesired { get; }

        /// <summary>
        /// Returns true if this node wants to be active. Use <see cref="IsActive"/> to determine if this item and its parents are active.
        /// </summary>
        bool IsActiveDesired { get; }

        /// <summary>
        /// Returns true if this object (and its ancestors) are active (were active last validation, or always active).
        /// </summary>
        bool IsActive { get; }

        /// <summary>
        /// Determines if this item is editable.
        /// </summary>
        bool IsEditable { get; }

        /// <summary>
        /// Determines if this item is wishes to be editable.
        /// </summary>
        bool IsEditableDesired { get; }

        /// <summary>
        /// Determines if this node is visible.
        /// </summary>
        /// <remarks>
        /// Must be implemented, since base implementation of is will not be accessible since we implement the property.
        /// </remarks>
        bool IsVisibleSelf { get; }

        /// <summary>
        /// Determines if this node is active.
        /// </summary>
        /// <remarks>
        /// Must be implemented, since base implementation of is will not be accessible since we implement the property.
        /// </remarks>
        bool IsActiveSelf { get; }

        /// <summary>
        /// Determines if this node is editable.
        /// </summary>
        /// <remarks>
        /// Must be implemented, since base implementation of is will not be accessible since we implement the property.
        /// </remarks>
        bool IsEditableSelf { get; }
        
		/// <summary>
		/// Validates this node; selectTab defaults to true, which presumably moves to the tab
		/// holding the problem.
		/// </summary>
		bool Validate(bool selectTab = true);
        /// <summary>
        /// Reports errors without running validation again.
        /// </summary>
        bool HasValidationErrors();

        /// <summary>
        /// Call to inform parents that this node has changed its active state.
        /// </summary>
        /// <returns>Return true if this node overrides the desired state of its children.</returns>
        bool TunnelActiveChanged(bool isChildActive);

        /// <summary>
        /// Called when a parent has informed this item that its Active state has changed.
        /// </summary>
        void BubbleActiveChanged(bool isParentActive);

        /// <summary>
        /// Call to inform parent that this node has changed its visible state.
        /// </summary>
        /// <returns>Return true if this node overrides the desired state of its children.</returns>
        bool TunnelVisibleChanged(bool isChildVisible);

        /// <summary>
        /// Called when a parent has informed this item that its Visible state has changed.
        /// </summary>
        void BubbleVisibleChanged(bool isParentVisible);

        /// <summary>
        /// Call to inform parents that this node has changed its editable state.
        /// </summary>
        /// <returns>Return true if this node overrides the desired state of its children.</returns>
        bool TunnelEditableChanged(bool isChildEditable);

        /// <summary>
        /// Called when a parent has informed this item that its Editable state has changed.
        /// </summary>
        void BubbleEditableChanged(bool isParentEditable);

        /// <summary>
        /// Cloning method for ILayoutNode
        /// </summary>
        /// <param name="wizardFragment">Generated clone will be a child of this wizard fragment.</param>
        /// <param name="layoutParent">Generated clone will have this layout parent.</param>
        /// <param name="layoutRepeatParent">Generated clone will have this repeat parent.</param>
        /// <param name="addFunction">A function to call to retreive a list of objects that need to be cloned.</param>
        /// <returns>A clone of this object.</returns>
        ILayoutNode Clone(WizardFragment wizardFragment, IContainer layoutParent, RepeatRow layoutRepeatParent, Action<ILayoutNode> addFunction);
        /// <summary>
        /// Serializes this node's answers into the given document, returning zero or more elements.
        /// The format flags decide what is written, and labels go under labelsNode.
        /// </summary>
        XElement[] SerializeData(AnswerFileFormat format, bool inProgress, bool includeDefaults, XDocument xmlDom, XElement labelsNode, Dictionary<Guid, string> providedData);
        /// <summary>
        /// Applies default answers to this node while the given page is current.
        /// </summary>
        void SetDefaults(Page currentPage, DefaultInfo defaultInfo);
        /// <summary>
        /// Releases whatever the node holds once it is discarded.
        /// </summary>
        void Cleanup();
    }
}
