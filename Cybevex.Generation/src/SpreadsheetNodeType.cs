namespace Cybevex.Generation
{
    /// <summary>
    /// What a SpreadsheetContentNode holds: whole rows, a cell range or a worksheet.
    /// </summary>
    internal enum SpreadsheetNodeType
    {
        Row,
        Range,
        Worksheet
    }
}
