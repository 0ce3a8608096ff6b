using System;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// The source of the repeate 
    /// </summary>
    [Serializable]
    public enum RepeatSourceType
    {
        /// <summary>
        /// Unknown
        /// </summary>
        Unknown = -1,
        /// <summary>
        /// Not a repeating item
        /// </summary>
        None = 0,
        /// <summary>
        /// The number of items in a data source
        /// </summary>
        DataSource = 1,
        /// <summary>
        /// The number of times a page has been repeated
        /// </summary>
        Page = 2,
        /// <summary>
        /// The number of times a section has been repeated
        /// </summary>
        Section = 3,
        /// <summary>
        /// The number of values in an input
        /// </summary>
        Input = 4,
        /// <summary>
        /// A fragment output returning a collection of query parameters
        /// </summary>
        FragmentOutput = 5,
    }
}
