/*
 * An IDataResult that is always empty. Enumeration, Rows and Columns return new empty lists, and
 * Count is 0. Any index throws ArgumentOutOfRangeException, AddColumn throws
 * NotSupportedException, and removing or reordering columns does nothing. Copy returns another
 * empty instance.
 */
using Cybevex.Model;
using System.Collections.Generic;

namespace Cybevex.QAWizard
{
    public class SkipDataResult : IDataResult
    {
        public System.Collections.Generic.IEnumerator<IDataRow> GetEnumerator()
        {
            return new List<IDataRow>().GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return new List<IDataRow>().GetEnumerator();
        }

        public IDataRow this[int index]
        {
            get { throw new System.ArgumentOutOfRangeException("index"); }
        }

        public IDataResult Copy()
        {
            return new SkipDataResult();
        }

        public IList<IDataColumn> Columns
        {
            // A new list on every read, so anything added to it is lost and Columns stays empty.
            get { return new List<IDataColumn>(); }
        }

        public void AddColumn(string name)
        {
            throw new System.NotSupportedException();
        }

        public void RemoveColumn(int index)
        {
            
        }

        public void ReorderColumns(List<DisplayField> displayFields)
        {
           
        }

        public IEnumerable<IDataRow> Rows
        {
            get { return new List<IDataRow>(); }
        }

        public int Count
        {
            get { return 0; }
        }
    }
}
