/*
 * Finds and builds label elements in answer-file XML for questions that sit inside nested repeated
 * rows. GetLabelByRowIndex recurses to the outermost repeat row. It then walks back down, picking
 * at each level the child element for that row's index. Along the way it adds repeated instances
 * to the QA node until the row count reaches the label count. EnsureLabelPath works the other way:
 * it finds or creates the collection element for each level from the outermost inwards, then finds
 * or creates the item element for the row.
 */
using System;
using System.Linq;
using System.Xml.Linq;

namespace Cybevex.QAWizard
{
    internal class AnswerFileHelper
    {
        public static XElement GetLabelByItemIndex(Question refQuestion, XElement valuesNode)
        {
            return GetLabelByRowIndex(refQuestion.LayoutRepeatParent, valuesNode);
        }

        public static XElement GetLabelByRowIndex(RepeatRow state, XElement valuesNode)
        {
            int count;
            XElement values = null;

            // For a nested row, the parent row's label element becomes the search scope. If that
            // lookup finds nothing, values stays null and the method returns null.
            if (state.RepeatRows.ParentState != null)
            {
                XElement newValuesNode = GetLabelByRowIndex(state.RepeatRows.ParentState, valuesNode);
                if (newValuesNode != null)
                {
                    values = newValuesNode;
                }
            }
            else
            {
                values = valuesNode;
            }

            if (values == null) return null;

            //When add first sub-row then the labels for that row don't
            //exist yet. Determine the labels count. If falls back to
            //using the child element count then if the first is deleted
            //we need to use the enclosing repeated section index as the
            //XML no longer matches the iterator values.
            if (values.Attribute("c") != null)
                count = Convert.ToInt32(values.Attribute("c").Value);
            else
                count = values.Elements().Count();

            //Work out whether we need to add a repeated instance for
            //this label.
            for (int iter = 1; iter <= count; iter++)
            {
                // Count is re-read on every pass. With a label count of 3 and one existing row,
                // the passes for 2 and 3 call AddRepeatedInstance unless an earlier call has
                // already raised Count.
                if (state.RepeatRows.Count < iter)
                {
                    state.RepeatRows.AssociatedQANode.AddRepeatedInstance(state.RepeatRows.Count);
                }
            }

            int index = state.RepeatRows.IndexOf(state);

            // If the first child carries an "i" attribute, the label is matched by that index;
            // otherwise by position. For a row at index 2 this is the element with i="2", or else
            // the third child.
            if (values.FirstNode != null && ((XElement)values.FirstNode).Attribute("i") != null)
            {
                return values.Elements().FirstOrDefault(l => (string)l.Attribute("i") == index.ToString());
            }
            else
            {
                return values.Elements().Skip(index).FirstOrDefault();
            }
        }

        /// <summary>
        /// Looks the item up by the row's index before creating it, so repeated calls for the same
        /// row reuse one element instead of adding duplicates.
        /// </summary>
        public static XElement EnsureLabelPath(RepeatRow layoutRepeatParent, XElement xmlLabel, string collectionName, string itemName)
        {
            XElement currentXML = EnsureLabelPathRecursive(layoutRepeatParent, xmlLabel, collectionName);

            XElement ret = currentXML.Elements(itemName)
                .Where(item => (string)item.Attribute("i") == layoutRepeatParent.RepeatRows.IndexOf(layoutRepeatParent).ToString())
                .FirstOrDefault();

            if (ret == null)
            {
                ret = new XElement(itemName);
                ret.Add(new XAttribute("i", layoutRepeatParent.RepeatRows.IndexOf(layoutRepeatParent).ToString()));
                currentXML.Add(ret);
            }

            return ret;
        }

        private static XElement EnsureLabelPathRecursive(RepeatRow repeat, XElement xmlLabel, string collectionName)
        {
            XElement parent = xmlLabel;
            int parentRepeatIndex = 0;
            XElement ret;

            // Nested levels look under the parent level's collection for a collection tagged with
            // the parent row's index.
            if (repeat.RepeatRows.ParentState != null)
            {
                parent = EnsureLabelPathRecursive(repeat.RepeatRows.ParentState, xmlLabel, collectionName);
                parentRepeatIndex = repeat.RepeatRows.ParentState.RepeatRows.IndexOf(repeat.RepeatRows.ParentState);
                ret = parent.Elements(collectionName)
                    .Where(coll => (string)coll.Attribute("i") == parentRepeatIndex.ToString()).FirstOrDefault();
            }
            else
            {
                // The outermost level takes the first matching child, and -1 marks that no "i"
                // attribute is written.
                ret = parent.Element(collectionName);
                parentRepeatIndex = -1;
            }

            if (ret == null)
            {
                ret = new XElement(collectionName);
                // A new collection records the current row count as "c" and the QA node's ObjectId
                // as "guid". Only nested levels also get the parent row index "i".
                ret.Add(new XAttribute("c", repeat.RepeatRows.Count.ToString()));
                ret.Add(new XAttribute("guid", repeat.RepeatRows.AssociatedQANode.ObjectId.ToString()));
                if (parentRepeatIndex > -1)
                {
                    ret.Add(new XAttribute("i", parentRepeatIndex.ToString()));
                }
                parent.Add(ret);
            }

            return ret;
        }
    }
}
