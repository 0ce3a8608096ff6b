// Stand-in for the Web API response compression handler (Microsoft.AspNet.WebApi.MessageHandlers.Compression):
// ServerCompressionHandler compresses a response body with the first compressor whose encoding the
// request's Accept-Encoding names (gzip, deflate); GZipCompressor and DeflateCompressor use
// System.IO.Compression.
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.AspNet.WebApi.MessageHandlers.Compression.Interfaces;

namespace Microsoft.AspNet.WebApi.MessageHandlers.Compression.Interfaces
{
    public interface ICompressor
    {
        string EncodingType { get; }

        Stream CreateCompressionStream(Stream output);
    }
}

namespace Microsoft.AspNet.WebApi.MessageHandlers.Compression.Compressors
{
    public class GZipCompressor : ICompressor
    {
        public string EncodingType
        {
            get { return "gzip"; }
        }

        public Stream CreateCompressionStream(Stream output)
        {
            return new GZipStream(output, CompressionMode.Compress, true);
        }
    }

    public class DeflateCompressor : ICompressor
    {
        public string EncodingType
        {
            get { return "deflate"; }
        }

        public Stream CreateCompressionStream(Stream output)
        {
            return new DeflateStream(output, CompressionMode.Compress, true);
        }
    }
}

namespace Microsoft.AspNet.WebApi.MessageHandlers.Compression
{
    /// <summary>Compresses responses for clients that accept one of the compressors' encodings (in the given order).</summary>
    public class ServerCompressionHandler : DelegatingHandler
    {
        private readonly ICompressor[] compressors;

        /// <summary>
        /// This stub compresses every body, whatever its size; the library's handler takes a
        /// content size threshold and leaves smaller bodies uncompressed.
        /// </summary>
        public ServerCompressionHandler(params ICompressor[] compressors)
        {
            this.compressors = compressors ?? new ICompressor[0];
        }

        protected override async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            HttpResponseMessage response = await base.SendAsync(request, cancellationToken);
            if (response == null || response.Content == null || response.Content.Headers.ContentEncoding.Any())
            {
                return response;
            }

            ICompressor compressor = compressors.FirstOrDefault(c => request.Headers.AcceptEncoding.Any(
                a => string.Equals(a.Value, c.EncodingType, StringComparison.OrdinalIgnoreCase) && (a.Quality ?? 1) > 0));
            if (compressor != null)
            {
                response.Content = new CompressedContent(response.Content, compressor);
            }

            return response;
        }

        private sealed class CompressedContent : HttpContent
        {
            private readonly HttpContent content;
            private readonly ICompressor compressor;

            public CompressedContent(HttpContent content, ICompressor compressor)
            {
                this.content = content;
                this.compressor = compressor;
                foreach (var header in content.Headers)
                {
                    if (!string.Equals(header.Key, "Content-Length", StringComparison.OrdinalIgnoreCase))
                    {
                        Headers.TryAddWithoutValidation(header.Key, header.Value);
                    }
                }

                Headers.ContentEncoding.Add(compressor.EncodingType);
            }

            protected override async Task SerializeToStreamAsync(Stream stream, TransportContext context)
            {
                using (Stream compressed = compressor.CreateCompressionStream(stream))
                {
                    await content.CopyToAsync(compressed);
                }
            }

            protected override bool TryComputeLength(out long length)
            {
                length = -1;
                return false;
            }

            protected override void Dispose(bool disposing)
            {
                if (disposing)
                {
                    content.Dispose();
                }

                base.Dispose(disposing);
            }
        }
    }
}
