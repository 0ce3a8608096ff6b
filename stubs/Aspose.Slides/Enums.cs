// Stand-in for the Aspose.Slides enumerations and small option types the project uses.
namespace Aspose.Slides
{
    public enum ShapeType
    {
        Rectangle
    }

    public enum FillType
    {
        NotDefined,
        NoFill,
        Solid
    }

    public enum BulletType
    {
        NotDefined,
        None,
        Symbol,
        Numbered,
        Picture
    }

    public enum NullableBool
    {
        NotDefined,
        False,
        True
    }

    public enum NumberedBulletStyle
    {
        NotDefined,
        BulletArabicPeriod,
        BulletArabicParenRight,
        BulletRomanUCPeriod,
        BulletRomanLCPeriod,
        BulletAlphaUCPeriod,
        BulletAlphaLCPeriod,
        BulletAlphaLCParenRight
    }

    public class License
    {
        /// <summary>Reads the stream it is given and unlocks nothing.</summary>
        public void SetLicense(System.IO.Stream stream)
        {
            stream.CopyTo(System.IO.Stream.Null);
        }
    }
}

namespace Aspose.Slides.Export
{
    public enum SaveFormat
    {
        Pptx,
        Odp,
        Xps,
        Pdf
    }

    public enum PdfCompliance
    {
        Pdf15,
        PdfA1b
    }

    public class PdfOptions
    {
        public PdfCompliance Compliance { get; set; }
    }
}

// The project's files import these namespaces without using a type from them.
namespace Aspose.Slides.Charts
{
    public enum ChartType
    {
        ClusteredColumn
    }
}

namespace Aspose.Slides.SlideShow
{
    public enum TransitionType
    {
        None
    }
}
