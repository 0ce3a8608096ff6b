using System;

namespace Cybevex.Produce
{
    /// <summary>
    /// Page List Item
    /// </summary>
    public class PageListItem
    {
        /// <summary>
        /// Gets or sets the name.
        /// </summary>
        /// <value>The name.</value>
        public string Name { get; set; }
        /// <summary>
        /// Gets or sets the index.
        /// </summary>
        /// <value>The index.</value>
        public string Index { get; set; }
        /// <summary>
        /// Gets or sets a value indicating whether this instance is valid.
        /// </summary>
        /// <value><c>true</c> if this instance is valid; otherwise, <c>false</c>.</value>
        public bool IsValid { get; set; }
        /// <summary>
        /// Gets or sets a value indicating whether this instance is current page.
        /// </summary>
        /// <value>
        /// <c>true</c> if this instance is current page; otherwise, <c>false</c>.
        /// </value>
        public bool IsCurrentPage { get; set; }
        /// <summary>
        /// Gets or sets the index of the repeat.
        /// </summary>
        /// <value>The index of the repeat.</value>
        public int RepeatIndex { get; set; }
        /// <summary>
        /// Gets or sets a value indicating whether this instance is visited.
        /// </summary>
        /// <value>
        /// <c>true</c> if this instance is visited; otherwise, <c>false</c>.
        /// </value>
        public bool IsVisited { get; set; }
        /// <summary>
        /// Gets or sets a value indicating whether this instance is sortable.
        /// </summary>
        /// <value>
        /// <c>true</c> if this instance is sortable; otherwise, <c>false</c>.
        /// </value>
        public bool IsSortable { get; set; }
    }
}
