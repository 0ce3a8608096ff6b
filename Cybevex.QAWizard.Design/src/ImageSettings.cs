/*
 * Image sizing options: maximum width and height in a chosen unit, a stretch flag, a scale and
 * alternative text. ResizedDimensions converts the image's pixel size and the limits to points,
 * lets MeasureConversionHelper scale them, and converts the result back to pixels.
 */
using Cybevex.Model;
using System;
using System.Text;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public class ImageSettings
    {
        public ImageSettings()
        {
            // Only the unit gets a default. The limits and scale start at zero and the text at
            // null.
            UnitOfMeasure = UnitsOfMeasure.Pixels;
        }

        public ImageSettings(ImageSettings settings)
        {
            // Copies each of the six settings; a null argument throws NullReferenceException.
            MaxHeight = settings.MaxHeight;
            MaxWidth = settings.MaxWidth;
            StretchToFit = settings.StretchToFit;
            UnitOfMeasure = settings.UnitOfMeasure;
            SizeScale = settings.SizeScale;
            AlternativeText = settings.AlternativeText;
        }

        public double MaxHeight { get; set; }
        public double MaxWidth { get; set; }
        public bool StretchToFit { get; set; }
        public UnitsOfMeasure UnitOfMeasure { get; set; }
        public double SizeScale { get; set; }
        public string AlternativeText { get; set; }

        public Size ResizedDimensions(float width, float height)
        {
            // The image size and the limits meet in points, so limits given in any unit are
            // compared with the image on one scale.
            Size size = MeasureConversionHelper.ScaleDimensions(
                MeasureConversionHelper.Convert((double)width, UnitsOfMeasure.Pixels, UnitsOfMeasure.Points),
                MeasureConversionHelper.Convert((double)height, UnitsOfMeasure.Pixels, UnitsOfMeasure.Points),
                0,
                0,
                MeasureConversionHelper.Convert(MaxWidth, UnitOfMeasure, UnitsOfMeasure.Points),
                MeasureConversionHelper.Convert(MaxHeight, UnitOfMeasure, UnitsOfMeasure.Points),
                StretchToFit
                );
            size.Width = MeasureConversionHelper.Convert(size.Width, UnitsOfMeasure.Points, UnitsOfMeasure.Pixels);
            size.Height = MeasureConversionHelper.Convert(size.Height, UnitsOfMeasure.Points, UnitsOfMeasure.Pixels);
            return size;
        }
    }
}
