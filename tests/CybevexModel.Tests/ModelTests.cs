/*
 * Checks the measure helpers: unit conversion, fitting a width and height into a box, and the
 * earliest-date extension on sequences, each against fixed expected values.
 */
using System;
using Cybevex.Model;
using Xunit;

namespace Cybevex.Model.Tests
{
    public class ModelTests
    {
        [Fact]
        public void ConvertsInchesToCentimetresThroughPoints()
        {
            // The expected values fix 2.54 centimetres and 96 pixels per inch; the last argument
            // is the number of decimal places compared.
            Assert.Equal(5.08, MeasureConversionHelper.Convert(2, UnitsOfMeasure.Inches, UnitsOfMeasure.Centimeters), 4);
            Assert.Equal(1, MeasureConversionHelper.Convert(96, UnitsOfMeasure.Pixels, UnitsOfMeasure.Inches), 6);
        }

        [Fact]
        public void ConvertGivesZeroForNonPositiveInput()
        {
            Assert.Equal(0, MeasureConversionHelper.Convert(-3, UnitsOfMeasure.Inches, UnitsOfMeasure.Points));
        }

        [Fact]
        public void ScaleDimensionsStretchesToTheTighterAxis()
        {
            // The expected size keeps the 2:1 shape of 200 by 100, so the width reaches 300 and
            // the height follows at 150.
            var size = MeasureConversionHelper.ScaleDimensions(200, 100, 50, 0, 300, 300, true);
            Assert.Equal(new Size { Width = 300, Height = 150 }, size);
        }

        [Fact]
        public void ScaleDimensionsShrinksAnOversizeImage()
        {
            var size = MeasureConversionHelper.ScaleDimensions(400, 100, 0, 0, 200, 0, false);
            Assert.Equal(new Size { Width = 200, Height = 50 }, size);
        }

        [Fact]
        public void MinOrDefaultOfNothingIsMinValue()
        {
            // An empty sequence gives DateTime.MinValue instead of an exception.
            Assert.Equal(DateTime.MinValue, new DateTime[0].MinOrDefault());
            Assert.Equal(new DateTime(2020, 1, 1), new[] { new DateTime(2021, 1, 1), new DateTime(2020, 1, 1) }.MinOrDefault());
        }
    }
}
