using Cybevex.QAWizard.Design;
using System;
using System.Threading.Tasks;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Something that can have a repeat wrapping around it.  This could be either a normal question (in the case of a detached repeat) or a <see cref="RepeatRow"/>
    /// </summary>
    public interface IRepeatSource : ILayoutNode
    {
        /// <summary>
        /// The enclosing repeat source, forming a chain for nested repeats.
        /// </summary>
        IRepeatSource ParentRepeatSource { get; set; }

        /// <summary>
        /// Kind of repeat source: a detached repeat question or a repeat row.
        /// </summary>
        RepeatSourceType RepeatSourceType { get; }        

        /// <summary>
        /// Returns the ID that objects may associate themselves to a repeatsource with.  This would be the 'Guid' of a question.  
        /// </summary>
        Guid RepeatSourceGuid { get; }

        /// <summary>
        /// Returns the ID that answers should be fetched from.  This would be the 'RowInstanceId' for questions inside the repeat, or the 'Guid' again for detached repeat questions.
        /// </summary>
        Guid RepeatSourceAttributeGuid { get; }

        /// <summary>
        /// Returns the wizard fragment that this row is a part of.
        /// </summary>
        WizardFragment WizardFragment { get; }

        /// <summary>
        /// Calls func once for each repeated instance, passing that instance's index.
        /// </summary>
        void RepeatSourceForEach(Action<int> func);

        /// <summary>
        /// Async form of RepeatSourceForEach, awaiting func for each index.
        /// </summary>
        Task RepeatSourceForEachAsync(Func<int, Task> func);

        /// <summary>
        /// Inserts a new repeated instance at insertIndex.
        /// </summary>
        void AddRepeatedInstance(int insertIndex);

        /// <summary>
        /// Inserts an instance bound to the data row at dataIndex, with an optional initial value.
        /// </summary>
        void AddRepeatedInstance(int insertIndex, int dataIndex, object dataValue = null);

        /// <summary>
        /// Same as AddRepeatedInstance, but raises no change events, for bulk loads.
        /// </summary>
        void AddRepeatedInstanceNoEvents(int insertIndex, int dataIndex, object dataValue = null);

        void RemoveRepeatedInstance(int index);

        /// <summary>
        /// Moves an instance between two positions.
        /// </summary>
        void MoveRepeatedInstance(int moveFromIndex, int moveToIndex);

        /// <summary>
        /// Index of the current instance within the ancestor repeat identified by parentGuid.
        /// </summary>
        int CurrentIndexOfParent(Guid parentGuid);

        /// <summary>
        /// Returns the current row instance ID.  This could be the 'RowInstanceId' for questions inside the repeat, or the 'Guid' again for detached repeat questions.
        /// </summary>
        Guid CurrentRowInstanceId { get; }

        /// <summary>
        /// Finds the page that encloses this repeat source.
        /// </summary>
        Page FindPage();

    }

    /// <summary>
    /// Raised when repeated rows are added or removed.
    /// </summary>
    public delegate void RowsModifiedEventHandler(RepeatModifiedEventArgs args);
    /// <summary>
    /// Raised when a repeated row is moved; it carries no arguments.
    /// </summary>
    public delegate void RowMovedEventHandler();    
}
