// Stand-in for Aspose.Words.Tables (Table, Row, Cell): the document's w:tbl, w:tr and w:tc elements.
using System.Linq;

namespace Aspose.Words.Tables
{
    public class Table : CompositeNode
    {
        public override NodeType NodeType => NodeType.Table;

        public NodeCollection<Row> Rows => new NodeCollection<Row>(this, NodeType.Row);

        public Row LastRow => Rows[-1];
    }

    public class Row : CompositeNode
    {
        public override NodeType NodeType => NodeType.Row;

        public NodeCollection<Cell> Cells => new NodeCollection<Cell>(this, NodeType.Cell);

        public Table ParentTable => ParentNode as Table;

        public bool IsFirstRow => ParentTable?.Rows[0] == this;

        public Cell FirstCell => Cells[0];

        public Cell LastCell => Cells[-1];

        public override string GetText() => base.GetText() + "\a";
    }

    public class Cell : CompositeNode
    {
        public override NodeType NodeType => NodeType.Cell;

        public Row ParentRow => ParentNode as Row;

        public bool IsFirstCell => ParentRow?.Cells[0] == this;

        public NodeCollection<Paragraph> Paragraphs => new NodeCollection<Paragraph>(this, NodeType.Paragraph);

        public Paragraph FirstParagraph => Paragraphs[0];

        public Paragraph LastParagraph => Paragraphs[-1];

        public override string GetText() => base.GetText() + "\a";
    }
}
