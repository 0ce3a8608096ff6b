// Stand-in for Aspose.BarCode: BarCodeBuilder, License, CodeLocation, BarCodeImageFormat and the
// encode types, with the members the project calls. Save draws a plain image: the code text on a
// white background (above or below a blank band, as CodeLocation says), turned by RotationAngleF.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using Aspose.BarCode.Generation;

namespace Aspose.BarCode
{
    public enum CodeLocation
    {
        Above,
        Below,
        None
    }

    public enum BarCodeImageFormat
    {
        Png
    }

    public class License
    {
        /// <summary>Reads the stream it is given, if any, and unlocks nothing.</summary>
        public void SetLicense(Stream stream)
        {
            stream?.CopyTo(Stream.Null);
        }
    }

    public class BarCodeBuilder
    {
        public string CodeText { get; set; } = string.Empty;
        public BaseEncodeType EncodeType { get; set; } = EncodeTypes.Code128;
        public CodeLocation CodeLocation { get; set; } = CodeLocation.Below;
        public float RotationAngleF { get; set; }
        public int Columns { get; set; }
        public int Rows { get; set; }

        /// <summary>
        /// Save ignores EncodeType, Columns, Rows and the format argument: it draws only the text
        /// and always writes PNG, while Aspose draws the bars of the chosen symbology, lays out
        /// two-dimensional codes by Columns and Rows, and writes the format asked for.
        /// </summary>
        public void Save(Stream stream, BarCodeImageFormat format)
        {
            using (var font = new Font(FontFamily.GenericMonospace, 10f))
            using (var measure = new Bitmap(1, 1))
            using (var g0 = Graphics.FromImage(measure))
            {
                string text = CodeLocation == CodeLocation.None ? string.Empty : CodeText ?? string.Empty;
                SizeF size = g0.MeasureString(text.Length == 0 ? " " : text, font);
                int width = Math.Max(1, (int)Math.Ceiling(size.Width)) + 8;
                int textHeight = (int)Math.Ceiling(size.Height);
                int height = textHeight + 40;

                using (var image = new Bitmap(width, height))
                {
                    using (var g = Graphics.FromImage(image))
                    {
                        g.Clear(Color.White);
                        float y = CodeLocation == CodeLocation.Above ? 0 : height - textHeight;
                        g.DrawString(text, font, Brushes.Black, 4, y);
                    }

                    Image output = image;
                    if (RotationAngleF % 360 != 0)
                    {
                        output = Rotate(image, RotationAngleF);
                    }

                    output.Save(stream, ImageFormat.Png);
                    if (output != image)
                    {
                        output.Dispose();
                    }
                }
            }
        }

        private static Image Rotate(Image image, float angle)
        {
            double radians = angle * Math.PI / 180;
            double cos = Math.Abs(Math.Cos(radians)), sin = Math.Abs(Math.Sin(radians));
            int width = (int)Math.Ceiling(image.Width * cos + image.Height * sin);
            int height = (int)Math.Ceiling(image.Width * sin + image.Height * cos);
            var rotated = new Bitmap(Math.Max(1, width), Math.Max(1, height));
            using (var g = Graphics.FromImage(rotated))
            {
                g.Clear(Color.White);
                g.TranslateTransform(width / 2f, height / 2f);
                g.RotateTransform(angle);
                g.DrawImage(image, -image.Width / 2f, -image.Height / 2f);
            }
            return rotated;
        }
    }
}

namespace Aspose.BarCode.Generation
{
    /// <summary>An encode type, known by its name.</summary>
    public class BaseEncodeType
    {
        internal BaseEncodeType(string name)
        {
            TypeName = name;
        }

        public string TypeName { get; }

        public override string ToString()
        {
            return TypeName;
        }
    }

    /// <summary>
    /// The encode types by name. Parse accepts any of the names the project's barcode types use.
    /// </summary>
    public static class EncodeTypes
    {
        private static readonly Dictionary<string, BaseEncodeType> m_Types = new Dictionary<string, BaseEncodeType>(StringComparer.OrdinalIgnoreCase);

        public static readonly BaseEncodeType Code128 = Add("Code128");
        public static readonly BaseEncodeType Pdf417 = Add("Pdf417");
        public static readonly BaseEncodeType AustraliaPost = Add("AustraliaPost");

        static EncodeTypes()
        {
            foreach (var name in new[] { "Codabar", "Code11", "Code39Extended", "Code93Extended", "DataMatrix", "EAN13", "EAN8",
                "Interleaved2of5", "ITF14", "Planet", "Postnet", "QR", "UPCA", "UPCE", "Code39Standard", "Code93Standard", "MSI",
                "Standard2of5", "BooklandEAN", "EAN128", "Aztec", "EAN14", "SSCC18", "MacroPdf417", "OneCode", "Matrix2of5",
                "DeutschePostIdentcode", "PZN", "ItalianPost25", "IATA2of5", "RM4SCC", "VIN", "OPC", "DeutschePostLeitcode", "ITF6" })
            {
                Add(name);
            }
        }

        private static BaseEncodeType Add(string name)
        {
            var type = new BaseEncodeType(name);
            m_Types[name] = type;
            return type;
        }

        public static bool Parse(string name, out BaseEncodeType encodeType)
        {
            return m_Types.TryGetValue(name ?? string.Empty, out encodeType);
        }
    }
}
