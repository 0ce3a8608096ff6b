/*
 * A node in a tree of schema model groups, stored as a first child plus a chain of siblings.
 * Occurs defaults to 1.
 */
using System.Xml.Schema;

namespace Cybevex.Generation
{
    internal class XmlInstanceGroup : XmlInstanceObject
    {
        public bool IsChoice { get; set; }

        public decimal Occurs { get; set; } = 1;

        public XmlInstanceGroup Parent { get; set; }

        public XmlInstanceGroup Sibling { get; set; }

        public XmlInstanceGroup Child { get; set; }

        internal void AddChild(XmlInstanceGroup obj)
        {
            // Sets the parent, then walks the sibling chain to its end so that children keep their
            // insertion order.
            obj.Parent = this;

            if (Child == null)
            {
                Child = obj;
            }
            else
            {
                // Make sure to add as last sibling
                XmlInstanceGroup last = null;
                var sibling = Child;
                while (sibling != null)
                {
                    last = sibling;
                    sibling = sibling.Sibling;
                }

                last.Sibling = obj;
            }
        }
    }
}
