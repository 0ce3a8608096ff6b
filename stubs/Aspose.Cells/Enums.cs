// Stand-in for the Aspose.Cells enumerations the project uses.
namespace Aspose.Cells
{
    /// <summary>
    /// Only six of Aspose.Cells's many save formats exist here.
    /// </summary>
    public enum SaveFormat
    {
        Xlsx,
        Xlsm,
        Excel97To2003,
        Xps,
        Ods,
        Pdf
    }

    public enum SheetType
    {
        Worksheet,
        Chart
    }

    public enum BackgroundType
    {
        None,
        Solid
    }

    public enum ProtectionType
    {
        None,
        All,
        Contents,
        Objects,
        Scenarios
    }
}

namespace Aspose.Cells.Rendering
{
    public enum PdfCompliance
    {
        None,
        PdfA1b
    }
}
