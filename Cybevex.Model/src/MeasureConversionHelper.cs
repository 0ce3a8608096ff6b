/*
 * Converts lengths between units by way of points, and scales a width and height by percentages
 * and then to fit maximum bounds. Convert multiplies the input into points (72 per inch, 2.834646
 * per millimetre, 12 per pica, 0.75 per pixel) and then divides by the target unit's factor.
 * ScaleDimensions applies an object percentage, then an instance percentage, then one
 * aspect-preserving fit factor, and returns a Size.
 */
using System;

namespace Cybevex.Model
{
    public class MeasureConversionHelper
    {
        /// <summary>
        /// A value of zero or below returns 0, not the input. Example: 2 cm is 2*10*2.834646 =
        /// 56.69 points, which divided by 72 gives 0.7874 inches.
        /// </summary>
        public static double Convert(double originalValue, UnitsOfMeasure convertFrom, UnitsOfMeasure convertTo)
        {
            double returnValue = 0;
            double valueInPoints = 0;
            if (originalValue > 0)
            {
                switch (convertFrom)
                {
                    case UnitsOfMeasure.Inches:
                        valueInPoints = originalValue * 72;
                        break;
                    case UnitsOfMeasure.Centimeters:
                        valueInPoints = (originalValue * 10) * 2.834646;
                        break;
                    case UnitsOfMeasure.Millimeters:
                        valueInPoints = originalValue * 2.834646;
                        break;
                    case UnitsOfMeasure.Points:
                        valueInPoints = originalValue;
                        break;
                    case UnitsOfMeasure.Picas:
                        valueInPoints = originalValue * 12;
                        break;
                    case UnitsOfMeasure.Pixels:
                        // 0.75 is exact as a float, so widening it to double loses nothing; 96
                        // pixels become 72 points.
                        valueInPoints = originalValue * 0.75F;
                        break;
                    default:
                        // An unrecognised source unit returns the input unchanged and skips the
                        // second switch.
                        return originalValue;
                }

                switch (convertTo)
                {
                    case UnitsOfMeasure.Inches:
                        returnValue = valueInPoints / 72;
                        break;
                    case UnitsOfMeasure.Centimeters:
                        returnValue = ((valueInPoints / 2.834646) / 10);
                        break;
                    case UnitsOfMeasure.Millimeters:
                        returnValue = (valueInPoints / 2.834646);
                        break;
                    case UnitsOfMeasure.Points:
                        returnValue = valueInPoints;
                        break;
                    case UnitsOfMeasure.Picas:
                        returnValue = valueInPoints / 12;
                        break;
                    case UnitsOfMeasure.Pixels:
                        returnValue = valueInPoints / 0.75F;
                        break;
                    default:
                        // An unrecognised target unit returns the original value, not the point
                        // value.
                        returnValue = originalValue;
                        break;
                }
            }
            return returnValue;
        }

        /// <summary>
        /// A percentage of zero or below is ignored, and a maximum of 0 leaves that side unbounded.
        /// Example: 200x100 at object scale 50 becomes 100x50; with maxWidth 80 and maxHeight 0 the
        /// factor is min(MaxValue/50, 80/100) = 0.8, which gives 80x40.
        /// </summary>
        public static Size ScaleDimensions(double width, double height, double sizeScaleObject, double sizeScaleInstance, double maxWidth, double maxHeight, bool stretchToFit)
        {
            double scalingFactor = 0;

            // Apply size scale factors
            if (sizeScaleObject > 0)
            {
                // The two percentages multiply, so 50 followed by 200 returns the original size.
                height = height * (sizeScaleObject / 100);
                width = width * (sizeScaleObject / 100);
            }

            if (sizeScaleInstance > 0)
            {
                height = height * (sizeScaleInstance / 100);
                width = width * (sizeScaleInstance / 100);
            }
            
            // Constrain to max dimensions
            if ((maxHeight > 0) || (maxWidth > 0))
            {
                // Swapping 0 for MaxValue makes the unbounded side's ratio huge, so Math.Min picks
                // the bounded side.
                if (maxHeight == 0) { maxHeight = double.MaxValue; }

                if (maxWidth == 0) { maxWidth = double.MaxValue; }

                // Taking the smaller ratio shrinks the shape until both sides fit, while keeping
                // its aspect ratio.
                if (height > maxHeight || width > maxWidth)
                {
                    var ratioHeight = (maxHeight / height);
                    var ratioWidth = (maxWidth / width);
                    scalingFactor = Math.Min(ratioHeight, ratioWidth);
                }
                else if (stretchToFit &&
                    ((height < maxHeight) || (maxHeight == double.MaxValue) ||
                    (width < maxWidth) || (maxWidth == double.MaxValue)))
                {
                    // Stretching uses the same smaller ratio. When both sides already equal their
                    // limits the condition fails, scalingFactor stays 0, and nothing changes.
                    var ratioHeight = (maxHeight / height);
                    var ratioWidth = (maxWidth / width);
                    scalingFactor = Math.Min(ratioHeight, ratioWidth);
                }

                // A factor of 0 means none was chosen and 1 would change nothing, so both skip
                // scaling.
                if (scalingFactor != 0 && scalingFactor != 1)
                {
                    height = height * scalingFactor;
                    width = width * scalingFactor;
                }
            }

            return new Size()
                {
                    Width = width,
                    Height = height
                };
        }
    }

    /// <summary>
    /// Width and height pair; Equals compares both fields exactly.
    /// </summary>
    public struct Size
    {
        public double Width;
        public double Height;

        public override bool Equals(object obj)
        {
            return obj is Size && ((Size)obj).Width == Width && ((Size)obj).Height == Height;
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }
    }
}
