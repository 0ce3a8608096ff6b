/*
 * Stores the plot area's background colour and border line style. The constructor sets a fixed
 * border colour, a NotSet dash style and width 1, and Clone copies all four values into a new
 * instance.
 */
using System;
using Cybevex.QAWizard;

namespace Cybevex.QAWizard
{
    [Serializable]
    public class ChartArea
    {

        #region Properties

        /// <summary>
        /// The constructor does not set this, so a new area has back colour 0 until it is assigned.
        /// </summary>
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

        public int BorderlineColour { get;set;}
        
        public ChartBorderlineDashStyle BorderlineDashStyle { get; set; }
        
        public int BorderlineWidth { get; set; }
        
        #endregion

        public ChartArea()
        {
            BorderlineColour = unchecked((int)0xFF808080); //Brushes.Gray.ToArgb();
            BorderlineDashStyle = ChartBorderlineDashStyle.NotSet;
            BorderlineWidth = 1;
        }

        #region Clone/Equals methods
        public ChartArea Clone()
        {
            return new ChartArea
            {
                BackColour = BackColour,
                BorderlineColour = BorderlineColour,
                BorderlineDashStyle = BorderlineDashStyle,
                BorderlineWidth = BorderlineWidth
            };
        }
        #endregion
    }
}
