/*
 * Stores one chart series: the question and answers its data comes from, plus its colour,
 * borderline and palette settings, with Clone producing a property-by-property copy.
 */
using System;
using System.Xml.Serialization;
using Cybevex.Model;
namespace Cybevex.QAWizard
{
    [Serializable()]
    public class Series
    {
        public string Name { get; set; }
        public Guid DataQuestionGuid { get; set; }
        public Guid CategoriesAnswer { get; set; }
        public Guid ValueAnswer { get; set; }
        public int BackColour { get; set; }
        public int BorderlineColour { get; set; }
        public ChartBorderlineDashStyle BorderlineDashStyle { get; set; }
        public int BorderlineWidth { get; set; }
        public ChartColourPalette ColourPalette { get; set; }

        /// <summary>
        /// A new series gets an empty name, a fixed back colour, a solid borderline one unit wide
        /// and no palette. The Guid properties and BorderlineColour keep their type defaults.
        /// </summary>
        public Series()
        {
            Name = "";
            BackColour = -10185235;
            BorderlineDashStyle = ChartBorderlineDashStyle.Solid;
            BorderlineWidth = 1;
            ColourPalette = ChartColourPalette.None;
        }

        /// <summary>
        /// Copies all nine properties through an object initializer, which runs after the
        /// constructor's defaults and overwrites them.
        /// </summary>
        public Series Clone()
        {

            return new Series { Name = Name, DataQuestionGuid = DataQuestionGuid, CategoriesAnswer = CategoriesAnswer, 
                                    ValueAnswer = ValueAnswer, BackColour = BackColour, BorderlineColour = BorderlineColour, 
                                    BorderlineDashStyle = BorderlineDashStyle, BorderlineWidth = BorderlineWidth, ColourPalette = ColourPalette };
        }

    }
}
