/*
 * Exercises the Talrarix encryption and XML helpers: Security's encryption with a string key,
 * XmlTransform's XSLT step, and XsdParsing's walk of a compiled schema into flat field paths. The
 * schema tests build their input with Compile, which reads XSD text into an XmlSchemaSet and
 * compiles it, so global elements and types are resolved before XsdParsing sees them. In the
 * expected field paths, a backslash joins child elements and a dot joins attributes. Each path
 * part carries the alias that the namespace map gives, unless the element is outside the
 * namespace.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Schema;
using Talrarix.Encryption;
using Talrarix.XmlHandling;
using Xunit;

namespace Cybevex.Common.Tests
{
    public class TalrarixTests
    {
        /// <summary>
        /// GlobalElements is filled only by Compile, so an uncompiled set would give ParseElement
        /// and FindBestRootIndex nothing to find.
        /// </summary>
        private static XmlSchemaSet Compile(string xsd)
        {
            var set = new XmlSchemaSet();
            set.Add(XmlSchema.Read(new StringReader(xsd), null));
            set.Compile();
            return set;
        }

        [Fact]
        public void Encrypt_RoundTripsWithItsKeyOnly()
        {
            // Non-ASCII letters, markup and a symbol outside Latin-1 check that the text comes
            // back intact after encryption.
            byte[] cipher = Security.Encrypt("Grüße <a/> ✓", "tenant-key-1");

            Assert.Equal("Grüße <a/> ✓", Security.Decrypt(cipher, "tenant-key-1"));
            // A different key fails with a CryptographicException instead of returning garbled
            // text.
            Assert.Throws<CryptographicException>(() => Security.Decrypt(cipher, "tenant-key-2"));
        }

        [Fact]
        public void Decrypt_RejectsAlteredData()
        {
            byte[] cipher = Security.Encrypt("payload", "k");
            // Flipping one bit in the middle of the cipher must make decryption throw rather than
            // return altered text.
            cipher[cipher.Length / 2] ^= 1;

            Assert.Throws<CryptographicException>(() => Security.Decrypt(cipher, "k"));
        }

        [Fact]
        public void EncryptToStream_DocumentDecryptsToParsableText()
        {
            var doc = new XDocument(new XElement("AnswerFile", new XElement("Answer", "1")));
            var stream = new MemoryStream();
            // The document is written encrypted into the stream; ToArray then returns the whole
            // buffer whatever the stream's position.
            Security.EncryptToStream(stream, doc, "k");

            // The third argument is passed as true for this stream-written form, and the result
            // must parse as XML with the Answer value intact.
            var text = Security.Decrypt(stream.ToArray(), "k", true);

            Assert.Equal("1", XDocument.Parse(text).Root.Element("Answer").Value);
        }

        [Fact]
        public void XmlTransform_ReplacesDocumentWithOutput()
        {
            // The stylesheet maps the root a to a new root c that holds the text of b.
            const string xslt = "<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform'>" +
                "<xsl:template match='/a'><c><xsl:value-of select='b'/></c></xsl:template></xsl:stylesheet>";
            var transform = new XmlTransform();
            transform.LoadTemplate(new MemoryStream(Encoding.UTF8.GetBytes(xslt)));
            var doc = XDocument.Parse("<a><b>42</b></a>");

            // Transform takes the document by ref and replaces it with the output, so afterwards
            // doc refers to a new tree.
            transform.Transform(ref doc);

            Assert.Equal("c", doc.Root.Name.LocalName);
            Assert.Equal("42", doc.Root.Value);
        }

        [Fact]
        public void ParseElement_ListsPathsRepeatsOptionalsAndTypes()
        {
            // The schema covers each case the walk handles: a repeating element with decimal
            // simple content and an attribute, an optional unqualified element, a dateTime
            // element, and an unsignedInt attribute on the root.
            var set = Compile(
                "<xs:schema xmlns:xs='http://www.w3.org/2001/XMLSchema' targetNamespace='urn:o' elementFormDefault='qualified'>" +
                "<xs:element name='order'><xs:complexType><xs:sequence>" +
                "<xs:element name='item' maxOccurs='unbounded'><xs:complexType><xs:simpleContent><xs:extension base='xs:decimal'>" +
                "<xs:attribute name='sku' type='xs:string'/></xs:extension></xs:simpleContent></xs:complexType></xs:element>" +
                "<xs:element name='note' type='xs:string' minOccurs='0' form='unqualified'/>" +
                "<xs:element name='placed' type='xs:dateTime'/>" +
                "</xs:sequence><xs:attribute name='id' type='xs:unsignedInt'/></xs:complexType></xs:element></xs:schema>");
            // Maps the target namespace to the prefix o used in the expected paths.
            var namespaces = new Dictionary<string, string> { { "urn:o", "o" } };
            var root = set.GlobalElements.Values.OfType<XmlSchemaElement>().Single();
            var fields = new List<XmlField>();
            var multi = new List<string>();
            var optional = new List<string>();

            // Fields, repeating paths and optional paths are collected into the three lists passed
            // in, and each path starts from the root's display name.
            XsdParsing.ParseElement(set, root, "urn:o", fields, multi, XsdParsing.GetNodeDisplayName(root.QualifiedName, namespaces), namespaces, optional, false, true);

            // The order follows the schema: the element, then each child in sequence with its own
            // attributes, then the root's attribute last. The note has no prefix because
            // form='unqualified' puts it outside the namespace.
            Assert.Equal(new[] { "o:order", @"o:order\o:item", @"o:order\o:item.sku", @"o:order\note", @"o:order\o:placed", "o:order.id" },
                fields.Select(f => f.Name));
            Assert.Equal(new[] { @"o:order\o:item" }, fields.Where(f => f.IsRepeated).Select(f => f.Name));
            Assert.Equal(new[] { @"o:order\note" }, fields.Where(f => f.NoNamespace).Select(f => f.Name));
            Assert.Equal(new[] { @"o:order\o:item" }, multi);
            Assert.Equal(new[] { @"o:order\note" }, optional);
            // fields[1] is item, whose simple content is decimal; fields[4] is placed; fields[5]
            // is the root's id. An unsignedInt can exceed Int32, and it comes back as long.
            Assert.Equal(typeof(decimal), fields[1].GetFieldType());
            Assert.Equal(typeof(DateTime), fields[4].GetFieldType());
            Assert.Equal(typeof(long), fields[5].GetFieldType());
        }

        [Fact]
        public void ParseElement_StopsAtRecursion()
        {
            // node contains itself through a ref, so following every child would never end.
            var set = Compile(
                "<xs:schema xmlns:xs='http://www.w3.org/2001/XMLSchema'><xs:element name='node'><xs:complexType><xs:sequence>" +
                "<xs:element ref='node' minOccurs='0' maxOccurs='unbounded'/></xs:sequence>" +
                "<xs:attribute name='name' type='xs:string'/></xs:complexType></xs:element></xs:schema>");
            var root = (XmlSchemaElement)set.GlobalElements[new XmlQualifiedName("node")];
            var dataFields = new List<XmlField>();
            var documentFields = new List<XmlField>();

            // The two calls differ only in the ninth argument.
            XsdParsing.ParseElement(set, root, null, dataFields, new List<string>(), "node", new Dictionary<string, string>(), new List<string>(), false, false);
            XsdParsing.ParseElement(set, root, null, documentFields, new List<string>(), "node", new Dictionary<string, string>(), new List<string>(), true, false);

            // With false, the recursive child is listed once as node\node and is not descended
            // into; with true, it is left out entirely.
            Assert.Equal(new[] { "node", @"node\node", "node.name" }, dataFields.Select(f => f.Name));
            Assert.Equal(new[] { "node", "node.name" }, documentFields.Select(f => f.Name));
        }

        [Fact]
        public void FindBestRootIndex_PicksElementThatHoldsTheOthers()
        {
            // line is declared globally and referenced from invoice, so both are global elements,
            // but only invoice contains the other.
            var set = Compile(
                "<xs:schema xmlns:xs='http://www.w3.org/2001/XMLSchema'>" +
                "<xs:element name='line' type='xs:string'/>" +
                "<xs:element name='invoice'><xs:complexType><xs:sequence><xs:element ref='line' maxOccurs='unbounded'/>" +
                "</xs:sequence></xs:complexType></xs:element></xs:schema>");

            // The result is a position in GlobalElements.Values, which is how the assertion maps
            // it back to a name.
            int index = XsdParsing.FindBestRootIndex(set, string.Empty, new Dictionary<string, string>());

            Assert.Equal("invoice", set.GlobalElements.Values.OfType<XmlSchemaElement>().ElementAt(index).Name);
        }
    }
}
