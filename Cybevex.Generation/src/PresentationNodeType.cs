namespace Cybevex.Generation
{
    /// <summary>
    /// What a PresentationContentNode holds: a paragraph, a table row or a slide.
    /// </summary>
    internal enum PresentationNodeType
    {
        Paragraph,
        Row,
        Slide
    }
}
