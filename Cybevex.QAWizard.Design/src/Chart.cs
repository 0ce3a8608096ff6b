/*
 * Holds the serializable settings that describe a chart. ChartProperties owns one Legend, one
 * ChartArea, an X and a Y Axis and a list of Series. Colours are kept as plain int values and line
 * styles as enum values, so each class can be copied field by field. Each class has a Clone that
 * builds a fresh instance through its own constructor and then overwrites its properties.
 * ChartProperties.Clone calls the Clone of every part it owns, so a cloned chart shares no chart
 * object with its source.
 */
using System;
using System.Collections.Generic;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public class Axis
    {
        /// <summary>
        /// Title starts as an empty string rather than null, so an axis built here always has a
        /// non-null title; the border starts solid and one unit wide.
        /// </summary>
        public Axis()
        {
            Title = "";
            Alignment = StringAlignment.Center;
            BorderlineColour = -8355712;
            BorderlineDashStyle = ChartBorderlineDashStyle.Solid;
            BorderlineWidth = 1;
        }

        public bool HideTitle { get; set; }
        public string Title { get; set; }
        public StringAlignment Alignment { get; set; }
        public bool HideLabels { get; set; }
        public bool HideFirstAndLastLabels { get; set; }
        public int BorderlineColour { get; set; }
        public ChartBorderlineDashStyle BorderlineDashStyle { get; set; }
        public int BorderlineWidth { get; set; }

        /// <summary>
        /// Every property is a value type or a string, so copying each one gives an independent
        /// axis; a property added to Axis must also be added here or clones fall back to the
        /// constructor default.
        /// </summary>
        public Axis Clone()
        {
            return new Axis()
            {
                HideTitle = HideTitle,
                Title = Title,
                Alignment = Alignment,
                HideLabels = HideLabels,
                HideFirstAndLastLabels = HideFirstAndLastLabels,
                BorderlineColour = BorderlineColour,
                BorderlineDashStyle = BorderlineDashStyle,
                BorderlineWidth = BorderlineWidth
            };
        }
    }

    [Serializable]
    public class ChartArea
    {
        /// <summary>
        /// Unlike an axis, the border dash style starts as NotSet, while colour and width get the
        /// same values as an axis; BackColour and Is3D keep their zero and false defaults.
        /// </summary>
        public ChartArea()
        {
            BorderlineColour = -8355712;
            BorderlineDashStyle = ChartBorderlineDashStyle.NotSet;
            BorderlineWidth = 1;
        }

        public int BackColour { get; set; }
        public int BorderlineColour { get; set; }
        public ChartBorderlineDashStyle BorderlineDashStyle { get; set; }
        public int BorderlineWidth { get; set; }
        public bool Is3D { get; set; }

        /// <summary>
        /// Copies all five properties, so the result can be edited without touching the source
        /// area.
        /// </summary>
        public ChartArea Clone()
        {
            return new ChartArea()
            {
                BackColour = BackColour,
                BorderlineColour = BorderlineColour,
                BorderlineDashStyle = BorderlineDashStyle,
                BorderlineWidth = BorderlineWidth,
                Is3D = Is3D
            };
        }
    }

    [Serializable]
    public class ChartProperties
    {
        /// <summary>
        /// Series starts as an empty list, while Title, Legend, ChartArea and both axes stay null
        /// until the caller sets them.
        /// </summary>
        public ChartProperties() 
        {
            ColourPalette = ChartColourPalette.Default;
            BackColour = -1;
            BorderlineColour = -1;
            BorderlineDashStyle = ChartBorderlineDashStyle.Solid;
            BorderlineWidth = 1;
            Series = new List<Series>();
        }

        public string Title { get; set; }
        public ChartColourPalette ColourPalette { get; set; }
        public int BackColour { get; set; }
        public int BorderlineColour { get; set; }
        public ChartBorderlineDashStyle BorderlineDashStyle { get; set; }
        public int BorderlineWidth { get; set; }
        public List<Series> Series { get; set; }
        public Legend Legend { get; set; }
        public ChartArea ChartArea { get; set; }
        public Axis AxisX { get; set; }
        public Axis AxisY { get; set; }

        /// <summary>
        /// Expects Legend, ChartArea, AxisX and AxisY to be set, since each is cloned through a
        /// direct call on it.
        /// </summary>
        public ChartProperties Clone()
        {
            // The copy comes from the constructor, so its Series list is already empty and only
            // receives the copies added below.
            ChartProperties clone = new ChartProperties();
            clone.Title = this.Title;
            clone.ColourPalette = ColourPalette;
            clone.BackColour = BackColour;
            clone.BorderlineColour = BorderlineColour;
            clone.BorderlineDashStyle = BorderlineDashStyle;
            clone.BorderlineWidth = BorderlineWidth;
            clone.Legend = this.Legend.Clone();
            clone.ChartArea = this.ChartArea.Clone();
            clone.AxisX = this.AxisX.Clone();
            clone.AxisY = this.AxisY.Clone();
            // Each series is cloned rather than shared, so editing a series on the copy leaves the
            // source chart unchanged; an empty Series list gives an empty list on the clone.
            foreach (var series in Series)
            {
                clone.Series.Add(series.Clone());
            }

            return clone;
        }
    }

    [Serializable]
    public class Legend
    {
        /// <summary>
        /// A new legend is visible, docked right and Near-aligned, while BackColour and
        /// BorderlineColour keep the int default of zero.
        /// </summary>
        public Legend()
        {
            IsVisible = true;
            Docking = Docking.Right;
            Alignment = StringAlignment.Near;
            BorderlineDashStyle = ChartBorderlineDashStyle.Solid;
            BorderlineWidth = 1;
        }

        public bool IsVisible { get; set; }
        public Docking Docking { get; set; }
        public StringAlignment Alignment { get; set; }
        public int BackColour { get; set; }
        public int BorderlineColour { get; set; }
        public ChartBorderlineDashStyle BorderlineDashStyle { get; set; }
        public int BorderlineWidth { get; set; }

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

    [Serializable]
    public class Series
    {
        /// <summary>
        /// DataQuestionGuid, CategoriesAnswer and ValueAnswer start as Guid.Empty, and the chart
        /// type defaults to Column with no palette and no data point labels.
        /// </summary>
        public Series()
        {
            Name = "";
            BackColour = -10185235;
            BorderlineDashStyle = ChartBorderlineDashStyle.Solid;
            BorderlineWidth = 1;
            ColourPalette = ChartColourPalette.None;
            ChartType = ChartType.Column;
            DataPointLabel = ChartDataPointLabel.None;
        }

        public string Name { get; set; }
        public Guid DataQuestionGuid { get; set; }
        public Guid CategoriesAnswer { get; set; }
        public Guid ValueAnswer { get; set; }
        public int BackColour { get; set; }
        public int BorderlineColour { get; set; }
        public ChartBorderlineDashStyle BorderlineDashStyle { get; set; }
        public int BorderlineWidth { get; set; }
        public ChartColourPalette ColourPalette { get; set; }
        public ChartType ChartType { get; set; }
        public ChartDataPointLabel DataPointLabel { get; set; }

        /// <summary>
        /// Keeps the same DataQuestionGuid, CategoriesAnswer and ValueAnswer values, so the copy
        /// refers to the same data as the source while its styling can change independently.
        /// </summary>
        public Series Clone()
        {
            return new Series()
            {
                Name = Name,
                DataQuestionGuid = DataQuestionGuid,
                CategoriesAnswer = CategoriesAnswer,
                ValueAnswer = ValueAnswer,
                BackColour = BackColour,
                BorderlineColour = BorderlineColour,
                BorderlineDashStyle = BorderlineDashStyle,
                BorderlineWidth = BorderlineWidth,
                ColourPalette = ColourPalette,
                ChartType = ChartType,
                DataPointLabel = DataPointLabel
            };
        }
    }
}
