/*
 * Exposes child layout nodes as a get-only list, so callers change its contents rather than
 * replace it.
 */
using System.Collections.Generic;

namespace Cybevex.QAWizard.Design
{
    public interface IContainer
    {
        /// <summary>
        /// Child elements
        /// </summary>
        IList<ILayoutNode> Children { get; }
    }
}
