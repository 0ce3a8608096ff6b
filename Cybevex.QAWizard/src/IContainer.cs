/*
 * Layout nodes that hold child nodes and can find the Page they belong to.
 */
using System.Collections.Generic;
using System.ComponentModel;

namespace Cybevex.QAWizard
{
    public interface IContainer : ILayoutNode
    {
        IEnumerable<ILayoutNode> Children { get; }
        Page FindPage();
    }
}
