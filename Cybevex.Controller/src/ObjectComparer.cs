using System;
using System.Collections.Generic;

namespace Cybevex.Controller
{
    /// <summary>
    /// Performs comparisons of objects returned from a qadatasource
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public class ObjectComparer<T> : IComparer<T>
    {
        #region Variables

        private string m_Direction;
        private string m_CompareField;
        private string[] m_FieldParts;

        #endregion

        #region Properties

        /// <summary>
        /// Direction of sort
        /// </summary>
        public string Direction
        {
            get { return m_Direction; }
            set { m_Direction = value; }
        }

        /// <summary>
        /// The field to sort on. Can sort on multiple fields by separating the field
        /// names with commas. Sorting is done in the order of the fields in the string.
        /// </summary>
        public string CompareField
        {
            get { return m_CompareField; }
            set
            {
                m_CompareField = value;
                // Names are split on commas without trimming, so "Name,Date" works but "Name,
                // Date" looks for a property called " Date".
                m_FieldParts = value.Split(',');
            }
        }
        #endregion

        #region Constructors

        /// <summary>
        /// Creates a new ObjectComparer and assigns the compare field and the direction
        /// for sorting.
        /// </summary>
        public ObjectComparer(string compareField, string direction)
        {
            m_CompareField = compareField;
            m_Direction = direction;
            m_FieldParts = compareField.Split(',');
        }
        #endregion

        #region Compare

        /// <summary>
        /// Compares two node values to each other
        /// </summary>
        public int Compare(T x, T y)
        {
            int result = 0;
            object valueX = null;
            object valueY = null;

            // Fields are compared in order, and the first non-zero result decides.
            foreach (string fieldName in m_FieldParts)
            {
                valueX = GetPropertyValue(x, fieldName);
                valueY = GetPropertyValue(y, fieldName);

                // Two nulls tie, and the comparison moves on to the next field.
                if (valueX == null && valueY == null)
                {
                    result = 0;
                    continue;
                }

                // Null sorts before any value in ascending order.
                if (valueX == null)
                {
                    result = -1;
                    break;
                }

                if (valueY == null)
                {
                    result = 1;
                    break;
                }

                // Non-null values must implement IComparable and accept the other value's type.
                result = ((IComparable)valueX).CompareTo(valueY);
                if (result != 0)
                {
                    break;
                }
            }

            // Only "DESC", in any case, reverses the order. Every other direction sorts ascending.
            if (m_Direction.Equals("DESC", StringComparison.OrdinalIgnoreCase))
            {
                result = -1 * result;
            }

            return result;
        }

        private object GetPropertyValue(T o, string field)
        {
            // The property is looked up on the runtime type of each object, not on T.
            return o.GetType().GetProperty(field).GetValue(o, null);
        }

        #endregion
    }
}
