/*
 * Holds display settings for one chart axis: title text and visibility, title alignment, label
 * visibility, and the style of the axis border line. The constructor sets a centred empty title
 * and a solid one-pixel border in a fixed ARGB colour, and leaves every hide flag false. Clone
 * copies all eight properties into a new instance. Each property is a value type or an immutable
 * string, so changing the copy never affects the original.
 */
using System;
using Cybevex.QAWizard;

namespace Cybevex.QAWizard
{
    [Serializable]
    public class Axis
    {
        #region Properties

        private bool m_hideTitle;
        public bool HideTitle
        {
            get
            {
                return m_hideTitle;
            }
            set
            {
                m_hideTitle = value;
            }
        }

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

        private StringAlignment m_alignment;
        public StringAlignment Alignment
        {
            get
            {
                return m_alignment;
            }
            set
            {
                m_alignment = value;
            }
        }

        private Boolean m_hideLabels;
        public Boolean HideLabels
        {
            get
            {
                return m_hideLabels;
            }
            set
            {
                m_hideLabels = value;
            }
        }

        private Boolean m_hideFirstAndLastLabels;
        public Boolean HideFirstAndLastLabels
        {
            get
            {
                return m_hideFirstAndLastLabels;
            }
            set
            {
                m_hideFirstAndLastLabels = value;
            }
        }

        /// <summary>
        /// An ARGB colour packed into an int, in the same form the constructor's unchecked cast
        /// produces.
        /// </summary>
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

        /// <summary>
        /// Title starts as an empty string rather than null, so code reading it on a new axis gets
        /// a non-null value.
        /// </summary>
        public Axis()
        {
            Title = "";
            Alignment = StringAlignment.Center;
            // The unchecked cast is needed because the hex literal is a uint above int.MaxValue;
            // it keeps the same 32 bits and yields a negative int.
            BorderlineColour = unchecked((int)(0xFF808080)); //Brushes.Gray.ToArgb();
            // An axis starts with a solid line, unlike ChartArea, whose border dash style defaults
            // to NotSet.
            BorderlineDashStyle = ChartBorderlineDashStyle.Solid;
            BorderlineWidth = 1;
        }

        #region Clone/Equals methods
        public Axis Clone()
        {
            return new Axis
            {
                HideTitle = HideTitle,
                Title = Title,
                HideLabels = HideLabels,
                Alignment = Alignment,
                HideFirstAndLastLabels = HideFirstAndLastLabels,
                BorderlineColour = BorderlineColour,
                BorderlineDashStyle = BorderlineDashStyle,
                BorderlineWidth = BorderlineWidth,
            };
        }
        #endregion

    }
}
