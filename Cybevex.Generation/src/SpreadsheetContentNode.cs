/*
 * Describes a block of spreadsheet content: its node type, source worksheet, first column, and row
 * and column counts.
 */
using Aspose.Cells;

namespace Cybevex.Generation
{
    internal class SpreadsheetContentNode
    {
        public SpreadsheetNodeType NodeType { get; set; }

        public Worksheet Worksheet { get; set; }

        public int FirstColumn { get; set; }

        public int RowCount { get; set; }

        public int ColumnCount { get; set; }
    }
}
