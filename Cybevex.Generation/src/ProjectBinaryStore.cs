/*
 * Loads project template binaries into document objects, keeps them in a small process-wide cache,
 * and gives each caller its own copy of mutable documents. A lookup first checks the static
 * dictionary under a key built from project, document and version. On a miss it reads the stream
 * and parses it by format type, then records the object in the dictionary and the key in the
 * queue. It then trims the oldest keys until at most ten are queued. Both collections are static,
 * so every instance shares one cache.
 */
using System;
using System.Collections.Concurrent;
using System.Threading.Tasks;

namespace Cybevex.Generation
{
    public class ProjectBinaryStore : IProjectBinaryStore
    {
        /// <summary>
        /// Holds the parsed objects by key, while the queue below keeps keys in insertion order for
        /// eviction.
        /// </summary>
        private static ConcurrentDictionary<string, object> m_DocCache = new ConcurrentDictionary<string, object>();
        private static ConcurrentQueue<string> m_CacheQueue = new ConcurrentQueue<string>();

        public async Task<object> GetDocumentObjectAsync(Guid projectGuid, Guid documentGuid, string version)
        {
            //Get cached version
            object cachedValue;
            // GUID strings have a fixed length, so the version text that follows them cannot make
            // keys for different documents collide.
            var cacheKey = projectGuid.ToString() + documentGuid.ToString() + version;
            m_DocCache.TryGetValue(cacheKey, out cachedValue);

            if (cachedValue == null)
            {
                //Add to cache
                var binaryStream = await Controller.ProjectController.GetBinaryStreamAsync(projectGuid, documentGuid, version);
                switch (binaryStream.FormatType)
                {
                    case Model.TemplateFormatType.WordBinary:
                    case Model.TemplateFormatType.WordDocx:
                    case Model.TemplateFormatType.WordDocm:
                        cachedValue = new Aspose.Words.Document(binaryStream.DocumentStream);
                        break;
                    case Model.TemplateFormatType.PowerPointPptx:
                        cachedValue = new Aspose.Slides.Presentation(binaryStream.DocumentStream);
                        break;
                    case Model.TemplateFormatType.ExcelXlsx:
                    case Model.TemplateFormatType.ExcelXlsm:
                        cachedValue = new Aspose.Cells.Workbook(binaryStream.DocumentStream);
                        break;
                    case Model.TemplateFormatType.Xsd:
                        cachedValue = System.Xml.Schema.XmlSchema.Read(binaryStream.DocumentStream, null);
                        break;
                    case Model.TemplateFormatType.Pdf:
                        cachedValue = new Aspose.Pdf.Document(binaryStream.DocumentStream);
                        break;
                    case Model.TemplateFormatType.Txt:
                    case Model.TemplateFormatType.Html:
                    case Model.TemplateFormatType.Csv:
                        var textDoc = new TextDocument(binaryStream.DocumentStream);
                        // Placeholders are isolated once at load, so every clone starts from the
                        // prepared text.
                        textDoc.IsolatePlaceholders();
                        cachedValue = textDoc;
                        break;
                    case Model.TemplateFormatType.Json:
                        // The readers are disposed as soon as the schema is loaded.
                        using (System.IO.StreamReader reader = new System.IO.StreamReader(binaryStream.DocumentStream))
                        using (Newtonsoft.Json.JsonTextReader jsonReader = new Newtonsoft.Json.JsonTextReader(reader))
                        {
                            cachedValue = Newtonsoft.Json.Schema.JSchema.Load(jsonReader);
                        }
                        break;
                    default:
                        // Unsupported format types return null and are never cached.
                        return null;
                }

                bool alreadyExists = false;
                // When another caller stored the same key first, this caller's object replaces it,
                // and the flag keeps the key from being queued twice.
                m_DocCache.AddOrUpdate(cacheKey, cachedValue, (s, o) =>
                {
                    //Race condition - key is already queued
                    alreadyExists = true;
                    return cachedValue;
                });
                if (!alreadyExists)
                {
                    m_CacheQueue.Enqueue(cacheKey);
                }

                //Remove first value if we have more than about 10 items in the cache
                if (m_CacheQueue.Count > 10)
                {
                    // The count is rechecked inside the lock, so concurrent trimmers remove only
                    // the excess. Example: an eleventh key makes the count 11, and the oldest key
                    // is dequeued and dropped from the dictionary. A caller already holding an
                    // evicted object can still copy it.
                    lock (m_CacheQueue)
                    {
                        while (m_CacheQueue.Count > 10)
                        {
                            string toRemove;
                            m_CacheQueue.TryDequeue(out toRemove);
                            object removedObj;
                            m_DocCache.TryRemove(toRemove, out removedObj);
                        }
                    }
                }
            }

            object returnValue = null;
            // Locking the cached instance serializes copies of it when several callers load the
            // same template at once.
            lock (cachedValue)
            {
                if (cachedValue is Aspose.Words.Document)
                {
                    returnValue = ((Aspose.Words.Document)cachedValue).Clone(true);
                }
                else if (cachedValue is Aspose.Slides.Presentation)
                {
                    // Presentations, workbooks and PDFs are copied by saving to a memory stream
                    // and reloading from position 0.
                    var memStream = new Dal.SlicedMemoryStream();
                    (cachedValue as Aspose.Slides.Presentation).Save(memStream, Aspose.Slides.Export.SaveFormat.Pptx);
                    memStream.Position = 0;
                    returnValue = new Aspose.Slides.Presentation(memStream);
                }
                else if (cachedValue is Aspose.Cells.Workbook)
                {
                    var memStream = new Dal.SlicedMemoryStream();
                    // Workbooks with macros are saved as Xlsm, so the macros survive the copy.
                    if ((cachedValue as Aspose.Cells.Workbook).HasMacro)
                        (cachedValue as Aspose.Cells.Workbook).Save(memStream, Aspose.Cells.SaveFormat.Xlsm);
                    else
                        (cachedValue as Aspose.Cells.Workbook).Save(memStream, Aspose.Cells.SaveFormat.Xlsx);
                    memStream.Position = 0;
                    returnValue = new Aspose.Cells.Workbook(memStream);
                }
                else if (cachedValue is Aspose.Pdf.Document)
                {
                    var memStream = new Dal.SlicedMemoryStream();
                    (cachedValue as Aspose.Pdf.Document).Save(memStream);
                    memStream.Position = 0;
                    returnValue = new Aspose.Pdf.Document(memStream);
                }
                else if (cachedValue is System.Xml.Schema.XmlSchema || cachedValue is Newtonsoft.Json.Schema.JSchema)
                {
                    // Schemas are returned as the shared cached instance rather than a copy.
                    returnValue = cachedValue;
                }
                else if (cachedValue is TextDocument)
                {
                    returnValue = ((TextDocument)cachedValue).Clone();
                }
            }

            // The result is already computed; Task.FromResult only wraps it for the async
            // signature.
            return await Task.FromResult(returnValue);
        }
    }
}
