using System;
using System.Threading.Tasks;

namespace Talrarix.Model
{
    /// <summary>
    /// Interface to enable inheriters to get added to the recently added page
    /// </summary>
    public interface ISyncItem
    {
        /// <summary>
        /// The category the sync item belongs to.
        /// </summary>
        string Category { get; }

        /// <summary>
        /// Text to display to the user
        /// </summary>
        string Title { get; }

        /// <summary>
        /// An image to display next to the Title
        /// </summary>
        Uri Image { get; }

        /// <summary>
        /// Asynchronously perform the sync operation
        /// </summary>
        /// <returns></returns>
        Task RunAsync();
    }
}
