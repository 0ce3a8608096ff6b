/*
 * A serializable set of chart-legend display settings with defaults set in the constructor and a
 * member-by-member copy in Clone.
 */
using System;
using System.Drawing;

namespace Cybevex.QAWizard
{
    [Serializable]
    public class Legend
    {
        public bool IsVisible { get; set; }
        public Docking Docking { get; set; }
        public StringAlignment Alignment { get; set; }
        /// <summary>
        /// The colour is held as an int and starts at 0, because the constructor does not set it.
        /// </summary>
        public int BackColour { get; set; }
        public int BorderlineColour { get; set; }
        public ChartBorderlineDashStyle BorderlineDashStyle { get; set; }
        public int BorderlineWidth { get; set; }

        /// <summary>
        /// Sets defaults so a new legend is visible, docked right, near-aligned, with a solid
        /// border one unit wide.
        /// </summary>
        public Legend()
        {
            IsVisible = true;
            Docking = Docking.Right;
            Alignment = StringAlignment.Near;
            BorderlineDashStyle = ChartBorderlineDashStyle.Solid;
            BorderlineWidth = 1;
        }

        /// <summary>
        /// Builds a new Legend through the parameterless constructor, then overwrites each of the
        /// seven properties with this instance's values, so none of the constructor defaults
        /// remain.
        /// </summary>
        public Legend Clone()
        {
            return new Legend()
            {
                IsVisible = IsVisible,
                Docking = Docking,
                Alignment = Alignment,
                BackColour = BackColour,
                BorderlineColour = BorderlineColour,
                BorderlineDashStyle = BorderlineDashStyle,
                BorderlineWidth = BorderlineWidth
            };
        }
    }
}
