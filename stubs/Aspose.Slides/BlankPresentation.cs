// Part of the Aspose.Slides stand-in: the package of a new presentation, one blank 4:3 slide on a
// plain master, layout and theme.
using System.IO;
using System.Linq;
using DocumentFormat.OpenXml.Packaging;

namespace Aspose.Slides
{
    internal static class BlankPresentation
    {
        private const string Ns = " xmlns:a=\"http://schemas.openxmlformats.org/drawingml/2006/main\" xmlns:r=\"http://schemas.openxmlformats.org/officeDocument/2006/relationships\" xmlns:p=\"http://schemas.openxmlformats.org/presentationml/2006/main\"";
        private const string Tree = "<p:cSld{0}><p:spTree><p:nvGrpSpPr><p:cNvPr id=\"1\" name=\"\"/><p:cNvGrpSpPr/><p:nvPr/></p:nvGrpSpPr><p:grpSpPr/></p:spTree></p:cSld>";

        public static byte[] Create()
        {
            var ms = new MemoryStream();
            using (var doc = PresentationDocument.Create(ms, DocumentFormat.OpenXml.PresentationDocumentType.Presentation))
            {
                var pres = doc.AddPresentationPart();
                var master = pres.AddNewPart<SlideMasterPart>("rId1");
                // The package gets this single layout, a blank one with no placeholders.
                // Aspose.Slides starts a new presentation with a master holding the usual set of
                // layouts, such as title and content. Here, a slide cloned in from elsewhere whose
                // layout name finds no match falls back to this blank layout.
                var layout = master.AddNewPart<SlideLayoutPart>("rId1");
                var theme = master.AddNewPart<ThemePart>("rId2");
                pres.AddPart(theme, "rId3");
                layout.AddPart(master, "rId1");
                var slide = pres.AddNewPart<SlidePart>("rId2");
                slide.AddPart(layout, "rId1");

                Feed(pres, "<p:presentation" + Ns + "><p:sldMasterIdLst><p:sldMasterId id=\"2147483648\" r:id=\"rId1\"/></p:sldMasterIdLst>" +
                    "<p:sldIdLst><p:sldId id=\"256\" r:id=\"rId2\"/></p:sldIdLst><p:sldSz cx=\"9144000\" cy=\"6858000\" type=\"screen4x3\"/>" +
                    "<p:notesSz cx=\"6858000\" cy=\"9144000\"/></p:presentation>");
                Feed(master, "<p:sldMaster" + Ns + ">" + string.Format(Tree, "") +
                    "<p:clrMap bg1=\"lt1\" tx1=\"dk1\" bg2=\"lt2\" tx2=\"dk2\" accent1=\"accent1\" accent2=\"accent2\" accent3=\"accent3\" accent4=\"accent4\" accent5=\"accent5\" accent6=\"accent6\" hlink=\"hlink\" folHlink=\"folHlink\"/>" +
                    "<p:sldLayoutIdLst><p:sldLayoutId id=\"2147483649\" r:id=\"rId1\"/></p:sldLayoutIdLst></p:sldMaster>");
                Feed(layout, "<p:sldLayout" + Ns + " type=\"blank\" preserve=\"1\">" + string.Format(Tree, " name=\"Blank\"") +
                    "<p:clrMapOvr><a:masterClrMapping/></p:clrMapOvr></p:sldLayout>");
                Feed(slide, "<p:sld" + Ns + ">" + string.Format(Tree, "") + "<p:clrMapOvr><a:masterClrMapping/></p:clrMapOvr></p:sld>");

                string fill = "<a:solidFill><a:schemeClr val=\"phClr\"/></a:solidFill>";
                string font = "<a:latin typeface=\"Calibri\"/><a:ea typeface=\"\"/><a:cs typeface=\"\"/>";
                string colors = string.Concat(new[] { "1F497D", "EEECE1", "4F81BD", "C0504D", "9BBB59", "8064A2", "4BACC6", "F79646", "0000FF", "800080" }
                    .Zip(new[] { "dk2", "lt2", "accent1", "accent2", "accent3", "accent4", "accent5", "accent6", "hlink", "folHlink" },
                        (rgb, name) => "<a:" + name + "><a:srgbClr val=\"" + rgb + "\"/></a:" + name + ">"));
                Feed(theme, "<a:theme xmlns:a=\"http://schemas.openxmlformats.org/drawingml/2006/main\" name=\"Office Theme\"><a:themeElements>" +
                    "<a:clrScheme name=\"Office\"><a:dk1><a:sysClr val=\"windowText\" lastClr=\"000000\"/></a:dk1><a:lt1><a:sysClr val=\"window\" lastClr=\"FFFFFF\"/></a:lt1>" + colors + "</a:clrScheme>" +
                    "<a:fontScheme name=\"Office\"><a:majorFont>" + font + "</a:majorFont><a:minorFont>" + font + "</a:minorFont></a:fontScheme>" +
                    "<a:fmtScheme name=\"Office\"><a:fillStyleLst>" + fill + fill + fill + "</a:fillStyleLst>" +
                    "<a:lnStyleLst>" + string.Concat(Enumerable.Repeat("<a:ln w=\"9525\">" + fill + "</a:ln>", 3)) + "</a:lnStyleLst>" +
                    "<a:effectStyleLst>" + string.Concat(Enumerable.Repeat("<a:effectStyle><a:effectLst/></a:effectStyle>", 3)) + "</a:effectStyleLst>" +
                    "<a:bgFillStyleLst>" + fill + fill + fill + "</a:bgFillStyleLst></a:fmtScheme></a:themeElements></a:theme>");
            }
            return ms.ToArray();
        }

        private static void Feed(OpenXmlPart part, string xml)
        {
            using (var w = new StreamWriter(part.GetStream(FileMode.Create), new System.Text.UTF8Encoding(false)))
                w.Write("<?xml version=\"1.0\" encoding=\"UTF-8\" standalone=\"yes\"?>" + xml);
        }
    }
}
