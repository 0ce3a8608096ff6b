/*
 * Describes one whole chart: title, palette, chart type, outer colours and border, plus the series
 * list and the legend, plot area and two axis objects. The constructor sets the scalar defaults
 * and creates an empty Series list, but leaves Legend, ChartArea, AxisX and AxisY null, so callers
 * must assign them before Clone is used. Clone copies the scalar values and replaces each nested
 * object and series with the result of its own Clone, so the copy does not share those objects
 * with the original.
 */
using System;
using System.Collections.Generic;
using Cybevex.QAWizard;

namespace Cybevex.QAWizard
{
    [Serializable]
    public class ChartProperties
    {

        #region Properties

        private string m_title;
        public string Title
        {
            get
            {
                return m_title;
            }
            set
            {
                m_title = value;
            }
        }

        private ChartColourPalette m_chartColourPalette;
        public ChartColourPalette ColourPalette
        {
            get
            {
                return m_chartColourPalette;
            }
            set
            {
                m_chartColourPalette = value;
            }
        }

        private ChartType m_chartType;
        public ChartType ChartType
        {
            get
            {
                return m_chartType;
            }
            set
            {
                m_chartType = value;
            }
        }

        private int m_backColour;
        public int BackColour
        {
            get
            {
                return m_backColour;
            }
            set
            {
                m_backColour = value;
            }
        }

        private int m_borderlineColour;
        public int BorderlineColour
        {
            get
            {
                return m_borderlineColour;
            }
            set
            {
                m_borderlineColour = value;
            }
        }

        private ChartBorderlineDashStyle m_borderlineDashStyle;
        public ChartBorderlineDashStyle BorderlineDashStyle
        {
            get
            {
                return m_borderlineDashStyle;
            }
            set
            {
                m_borderlineDashStyle = value;
            }
        }

        private int m_borderlineWidth;
        public int BorderlineWidth
        {
            get
            {
                return m_borderlineWidth;
            }
            set
            {
                m_borderlineWidth = value;
            }
        }

        #endregion

        #region Properties

        private List<Series> m_Series;
        public List<Series> Series
        {
            get
            {
                return m_Series;
            }
            set
            {
                m_Series = value;
            }
        }

        private Legend m_Legend;
        public Legend Legend
        {
            get
            {
                return m_Legend;
            }
            set
            {
                m_Legend = value;
            }
        }

        private ChartArea m_ChartArea;
        public ChartArea ChartArea
        {
            get
            {
                return m_ChartArea;
            }
            set
            {
                m_ChartArea = value;
            }
        }

        private Axis m_AxisX;
        public Axis AxisX
        {
            get
            {
                return m_AxisX;
            }
            set
            {
                m_AxisX = value;
            }
        }

        private Axis m_AxisY;
        public Axis AxisY
        {
            get
            {
                return m_AxisY;
            }
            set
            {
                m_AxisY = value;
            }
        }
        #endregion

        public ChartProperties()
        {
            ColourPalette = ChartColourPalette.Default;
            ChartType = ChartType.Column;
            // Both colours use the same all-ones 32-bit pattern, which the unchecked cast turns
            // into the int -1.
            BackColour = unchecked((int)0xFFFFFFFF);
            BorderlineColour = unchecked((int)0xFFFFFFFF);
            BorderlineDashStyle = ChartBorderlineDashStyle.Solid;
            BorderlineWidth = 1;
            // Series is the only nested member created here, and Clone relies on the new
            // instance's list being empty and ready for Add.
            Series = new List<Series>();
        }

        #region Clone/Equals methods
        /// <summary>
        /// Precondition: Legend, ChartArea, AxisX, AxisY and Series must be non-null, because each
        /// is dereferenced without a check and a null one throws NullReferenceException.
        /// </summary>
        public ChartProperties Clone()
        {
            // Building the copy through the constructor supplies the empty Series list; the scalar
            // defaults the constructor sets are then overwritten below.
            ChartProperties newObj = new ChartProperties();
            newObj.Title = Title;
            newObj.ColourPalette = ColourPalette;
            newObj.ChartType = ChartType;
            newObj.BackColour = BackColour;
            newObj.BorderlineColour = BorderlineColour;
            newObj.BorderlineDashStyle = BorderlineDashStyle;
            newObj.BorderlineWidth = BorderlineWidth;

            // Title is a string and the other scalars are value types, so plain assignment is
            // enough for them; the nested objects are copied through their own Clone.
            newObj.Legend = Legend.Clone();
            newObj.ChartArea = ChartArea.Clone();
            newObj.AxisX = AxisX.Clone();
            newObj.AxisY = AxisY.Clone();

            // Series are added in their original order, so each index refers to the matching
            // series in the original and the copy.
            foreach (Series serie in Series)
            {
                newObj.Series.Add(serie.Clone());
            }

            return newObj;
        }
        #endregion

    }
}
