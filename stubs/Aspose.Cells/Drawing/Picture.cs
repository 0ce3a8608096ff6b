// Stand-in for Aspose.Cells.Drawing pictures: images placed on a sheet, written into its drawing part.
using System;
using System.Collections.Generic;
using System.IO;

namespace Aspose.Cells.Drawing
{
    public class Picture
    {
        internal byte[] Data;
        internal int Row, Column;

        public string AlternativeText { get; set; }
        public double WidthPt { get; set; }
        public double HeightPt { get; set; }

        internal Picture Clone() => (Picture)MemberwiseClone();
    }

    public class PictureCollection
    {
        internal readonly List<Picture> Items = new List<Picture>();

        public Picture this[int index] => Items[index];

        /// <summary>Adds the image at the cell, at its own pixel size (96 dpi); returns its index.</summary>
        public int Add(int upperLeftRow, int upperLeftColumn, Stream stream)
        {
            var ms = new MemoryStream();
            stream.CopyTo(ms);
            var pic = new Picture { Data = ms.ToArray(), Row = upperLeftRow, Column = upperLeftColumn, WidthPt = 72, HeightPt = 72 };
            try
            {
                using (var img = System.Drawing.Image.FromStream(new MemoryStream(pic.Data)))
                {
                    pic.WidthPt = img.Width * 72.0 / 96.0;
                    pic.HeightPt = img.Height * 72.0 / 96.0;
                }
            }
            catch (ArgumentException)
            {
            }
            Items.Add(pic);
            return Items.Count - 1;
        }
    }

}
