// Stand-in for Aspose.Slides.Presentation: a .pptx package opened in memory through the Open XML
// SDK and edited in place. Saving as PPTX writes the package; ODP and PDF hold the slides' text
// only and XPS blank pages (no renderer here); printing does nothing (no printer here).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using AsposeStandIn;
using Aspose.Slides.Util;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using Aspose.Slides.Export;
using A = DocumentFormat.OpenXml.Drawing;
using P = DocumentFormat.OpenXml.Presentation;

namespace Aspose.Slides
{
    public interface IImageCollection
    {
        IPPImage AddImage(Stream stream);
    }

    internal class ImageCollection : IImageCollection
    {
        /// <summary>
        /// The bytes go only into the returned image. This collection keeps no list of what was
        /// added, whereas in Aspose.Slides the added image joins the presentation's image
        /// collection.
        /// </summary>
        public IPPImage AddImage(Stream stream)
        {
            var ms = new MemoryStream();
            stream.CopyTo(ms);
            return new PPImage { Data = ms.ToArray() };
        }
    }

    public interface IDocumentProperties
    {
        string Author { get; set; }
        string Company { get; set; }
        string Title { get; set; }
        object this[string name] { get; set; }
        bool ContainsCustomProperty(string name);
    }

    internal class DocumentProperties : IDocumentProperties
    {
        public readonly List<KeyValuePair<string, object>> Custom = new List<KeyValuePair<string, object>>();

        public string Author { get; set; }
        public string Company { get; set; }
        public string Title { get; set; }

        public bool ContainsCustomProperty(string name) => Custom.Any(kv => kv.Key == name);

        public object this[string name]
        {
            get { return Custom.FirstOrDefault(kv => kv.Key == name).Value; }
            set
            {
                int i = Custom.FindIndex(kv => kv.Key == name);
                var entry = new KeyValuePair<string, object>(name, value);
                if (i >= 0) Custom[i] = entry;
                else Custom.Add(entry);
            }
        }
    }

    public interface IProtectionManager
    {
        void SetWriteProtection(string password);
    }

    /// <summary>Write protection: a SHA-512 modify verifier (ECMA-376) in presentation.xml.</summary>
    internal class ProtectionManager : IProtectionManager
    {
        private readonly Presentation m_Owner;

        public ProtectionManager(Presentation owner)
        {
            m_Owner = owner;
        }

        public void SetWriteProtection(string password)
        {
            var salt = new byte[16];
            using (var rng = RandomNumberGenerator.Create()) rng.GetBytes(salt);
            const int spin = 100000;
            byte[] hash;
            using (var sha = SHA512.Create())
            {
                hash = sha.ComputeHash(salt.Concat(Encoding.Unicode.GetBytes(password)).ToArray());
                for (int i = 0; i < spin; i++)
                    hash = sha.ComputeHash(hash.Concat(BitConverter.GetBytes(i)).ToArray());
            }
            var pres = m_Owner.Document.PresentationPart.Presentation;
            pres.GetFirstChild<P.ModificationVerifier>()?.Remove();
            var verifier = new P.ModificationVerifier
            {
                CryptographicProviderType = DocumentFormat.OpenXml.Presentation.CryptProviderValues.RsaAES,
                CryptographicAlgorithmClass = DocumentFormat.OpenXml.Presentation.CryptAlgorithmClassValues.Hash,
                CryptographicAlgorithmType = DocumentFormat.OpenXml.Presentation.CryptAlgorithmValues.TypeAny,
                CryptographicAlgorithmSid = 14,
                SpinCount = spin,
                SaltData = Convert.ToBase64String(salt),
                HashData = Convert.ToBase64String(hash)
            };
            var ext = pres.GetFirstChild<P.PresentationExtensionList>();
            if (ext != null) pres.InsertBefore(verifier, ext);
            else pres.Append(verifier);
        }
    }

    public interface ISlideSize
    {
        SizeF Size { get; }
    }

    internal class SlideSize : ISlideSize
    {
        private readonly Presentation m_Owner;

        public SlideSize(Presentation owner)
        {
            m_Owner = owner;
        }

        public SizeF Size
        {
            get
            {
                var sz = m_Owner.Document.PresentationPart.Presentation.SlideSize;
                return sz == null ? new SizeF(720, 540) : new SizeF(sz.Cx / 12700f, sz.Cy / 12700f);
            }
        }
    }

    public interface ISlideCollection : IEnumerable<ISlide>
    {
        int Count { get; }
        ISlide this[int index] { get; }
        ISlide AddClone(ISlide sourceSlide);
        ISlide InsertClone(int index, ISlide sourceSlide);
        void Remove(ISlide value);
        int IndexOf(ISlide slide);
    }

    internal class SlideCollection : ISlideCollection
    {
        private readonly Presentation m_Owner;

        public SlideCollection(Presentation owner)
        {
            m_Owner = owner;
        }

        private PresentationPart Part => m_Owner.Document.PresentationPart;

        private P.SlideIdList IdList
        {
            get
            {
                var pres = Part.Presentation;
                if (pres.SlideIdList == null)
                {
                    var list = new P.SlideIdList();
                    var after = (OpenXmlElement)pres.HandoutMasterIdList ?? (OpenXmlElement)pres.NotesMasterIdList ?? pres.SlideMasterIdList;
                    after.InsertAfterSelf(list);
                }
                return pres.SlideIdList;
            }
        }

        private List<Slide> Items => IdList.Elements<P.SlideId>()
            .Select(id => Slide.For((SlidePart)Part.GetPartById(id.RelationshipId), m_Owner)).ToList();

        public int Count => Items.Count;
        public ISlide this[int index] => Items[index];
        public int IndexOf(ISlide slide) => Items.IndexOf(slide as Slide);

        public ISlide AddClone(ISlide sourceSlide) => InsertClone(Count, sourceSlide);

        /// <summary>
        /// Copies the slide, with the parts it uses, into this presentation at index. The copy uses
        /// this presentation's layout of the same name, else its first layout.
        /// </summary>
        public ISlide InsertClone(int index, ISlide sourceSlide)
        {
            var source = ((Slide)sourceSlide).Part;
            source.Slide.Save();
            var part = Part.AddNewPart<SlidePart>();
            using (var s = source.GetStream()) part.FeedData(s);
            foreach (var rel in source.Parts)
            {
                if (rel.OpenXmlPart is SlideLayoutPart || rel.OpenXmlPart is NotesSlidePart) continue;
                part.AddPart(rel.OpenXmlPart, rel.RelationshipId);
            }
            foreach (var ext in source.ExternalRelationships)
                part.AddExternalRelationship(ext.RelationshipType, ext.Uri, ext.Id);
            foreach (var link in source.HyperlinkRelationships)
                part.AddHyperlinkRelationship(link.Uri, link.IsExternal, link.Id);

            var sourceLayout = source.SlideLayoutPart;
            var layouts = Part.SlideMasterParts.SelectMany(m => m.SlideLayoutParts).ToList();
            var layout = layouts.FirstOrDefault(l => sourceLayout != null &&
                l.SlideLayout?.CommonSlideData?.Name?.Value == sourceLayout.SlideLayout?.CommonSlideData?.Name?.Value) ?? layouts.First();
            string layoutId = sourceLayout != null ? source.GetIdOfPart(sourceLayout) : null;
            if (layoutId == null || part.Parts.Any(p => p.RelationshipId == layoutId)) part.AddPart(layout);
            else part.AddPart(layout, layoutId);

            var ids = IdList;
            uint next = Math.Max(256u, ids.Elements<P.SlideId>().Select(i => i.Id.Value + 1).DefaultIfEmpty(256u).Max());
            var slideId = new P.SlideId { Id = next, RelationshipId = Part.GetIdOfPart(part) };
            var existing = ids.Elements<P.SlideId>().ToList();
            if (index < existing.Count) ids.InsertBefore(slideId, existing[index]);
            else ids.Append(slideId);
            return Slide.For(part, m_Owner);
        }

        public void Remove(ISlide value)
        {
            var slide = (Slide)value;
            string relId = Part.GetIdOfPart(slide.Part);
            IdList.Elements<P.SlideId>().FirstOrDefault(i => i.RelationshipId == relId)?.Remove();
            Part.DeletePart(slide.Part);
        }

        public IEnumerator<ISlide> GetEnumerator() => Items.Cast<ISlide>().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public interface IPresentation : IDisposable
    {
        ISlideCollection Slides { get; }
        IImageCollection Images { get; }
        IDocumentProperties DocumentProperties { get; }
        IProtectionManager ProtectionManager { get; }
        ISlideSize SlideSize { get; }
        void Save(string fname, SaveFormat format);
        void Save(string fname, SaveFormat format, PdfOptions options);
        void Save(Stream stream, SaveFormat format);
    }

    public class Presentation : IPresentation
    {
        internal PresentationDocument Document;
        private readonly DocumentProperties m_Properties = new DocumentProperties();

        /// <summary>A new presentation of one blank slide.</summary>
        public Presentation()
        {
            Open(BlankPresentation.Create());
        }

        public Presentation(string file)
        {
            Open(File.ReadAllBytes(file));
        }

        public Presentation(Stream stream)
        {
            var ms = new MemoryStream();
            stream.CopyTo(ms);
            Open(ms.ToArray());
        }

        private void Open(byte[] data)
        {
            // Input that begins with these two bytes is refused as a binary .ppt file.
            // Aspose.Slides opens such presentations itself.
            if (data.Length >= 4 && data[0] == 0xD0 && data[1] == 0xCF)
                throw new NotSupportedException("Binary .ppt presentations cannot be read here; use .pptx");
            var ms = new MemoryStream();
            ms.Write(data, 0, data.Length);
            ms.Position = 0;
            Document = PresentationDocument.Open(ms, true);
            Slides = new SlideCollection(this);
            Images = new ImageCollection();
            ProtectionManager = new ProtectionManager(this);
            SlideSize = new SlideSize(this);
            m_Properties.Author = Document.PackageProperties.Creator;
            m_Properties.Title = Document.PackageProperties.Title;
            m_Properties.Company = Document.ExtendedFilePropertiesPart?.Properties?.Company?.Text;
            m_Properties.Custom.AddRange(OfficeProperties.ReadCustom(Document.CustomFilePropertiesPart));
        }

        public ISlideCollection Slides { get; private set; }
        public IImageCollection Images { get; private set; }
        public IDocumentProperties DocumentProperties => m_Properties;
        public IProtectionManager ProtectionManager { get; private set; }
        public ISlideSize SlideSize { get; private set; }

        public void Save(string fname, SaveFormat format)
        {
            using (var fs = File.Create(fname))
                Save(fs, format);
        }

        public void Save(string fname, SaveFormat format, PdfOptions options)
        {
            // The options, and with them the PDF compliance level, are ignored here. Aspose.Slides
            // applies them when it writes the PDF.
            Save(fname, format);
        }

        public void Save(Stream stream, SaveFormat format)
        {
            switch (format)
            {
                case SaveFormat.Pptx:
                    WriteProperties();
                    Document.Save();
                    using (var copy = Document.Clone(stream))
                    {
                        // The copy does not carry the core properties over by itself.
                        var from = Document.PackageProperties;
                        var to = copy.PackageProperties;
                        to.Creator = from.Creator;
                        to.Title = from.Title;
                        to.Subject = from.Subject;
                        to.Keywords = from.Keywords;
                        to.Description = from.Description;
                        to.LastModifiedBy = from.LastModifiedBy;
                        to.Created = from.Created;
                        to.Modified = DateTime.UtcNow;
                    }
                    break;
                case SaveFormat.Odp:
                    PlainFiles.WriteOdp(stream, Slides.Select(s => new KeyValuePair<string, List<string>>(s.Name, SlideText(s))).ToList());
                    break;
                case SaveFormat.Pdf:
                    PlainFiles.WritePdf(stream, Slides.Select(SlideText).ToList());
                    break;
                case SaveFormat.Xps:
                    PlainFiles.WriteXps(stream, Slides.Count);
                    break;
            }
        }

        private static List<string> SlideText(ISlide slide) =>
            SlideUtil.FramesOf(slide.Shapes).SelectMany(f => f.Paragraphs.Select(p => p.Text)).ToList();

        /// <summary>No printer is here: nothing is printed.</summary>
        public void Print(System.Drawing.Printing.PrinterSettings printerSettings)
        {
        }

        private void WriteProperties()
        {
            if (m_Properties.Author != null) Document.PackageProperties.Creator = m_Properties.Author;
            if (m_Properties.Title != null) Document.PackageProperties.Title = m_Properties.Title;
            if (m_Properties.Company != null)
            {
                var ext = Document.ExtendedFilePropertiesPart ?? Document.AddExtendedFilePropertiesPart();
                if (ext.Properties == null) ext.Properties = new DocumentFormat.OpenXml.ExtendedProperties.Properties();
                ext.Properties.Company = new DocumentFormat.OpenXml.ExtendedProperties.Company(m_Properties.Company);
                ext.Properties.Save();
            }
            if (m_Properties.Custom.Count > 0)
                OfficeProperties.WriteCustom(Document.CustomFilePropertiesPart ?? Document.AddCustomFilePropertiesPart(), m_Properties.Custom);
        }

        public void Dispose()
        {
            Document?.Dispose();
            Document = null;
        }
    }
}

namespace Aspose.Slides.Util
{
    public static class SlideUtil
    {
        /// <summary>The text frames of every slide's shapes, groups and table cells, in slide order.</summary>
        public static ITextFrame[] GetAllTextFrames(IPresentation pres, bool withMasters)
        {
            // The withMasters argument is ignored, so frames on masters and layouts are never
            // included. Aspose.Slides adds those frames when the argument is true.
            return pres.Slides.SelectMany(s => FramesOf(s.Shapes)).ToArray();
        }

        internal static IEnumerable<ITextFrame> FramesOf(IShapeCollection shapes)
        {
            foreach (var shape in shapes)
            {
                if (shape is IAutoShape auto && auto.TextFrame != null) yield return auto.TextFrame;
                else if (shape is IGroupShape group)
                    foreach (var f in FramesOf(group.Shapes)) yield return f;
                else if (shape is ITable table)
                    foreach (var row in table.Rows)
                        for (int i = 0; i < row.Count; i++)
                            yield return row[i].TextFrame;
            }
        }
    }
}
