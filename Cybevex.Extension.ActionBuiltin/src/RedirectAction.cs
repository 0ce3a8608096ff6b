using System;
using System.Collections.Generic;
using System.IO;
using System.Security;
using System.Threading.Tasks;
using Cybevex.Extension.Action;
using Cybevex.QAWizard;
using Microsoft.Security.Application;

namespace Cybevex.Extension.ActionBuiltin
{
    class RedirectAction : ActionConnector
    {
        public override ExtensionIdentity ExtensionIdentity { get; protected set; } = new ExtensionIdentity()
        {
            Id = new Guid("AFCAF706-F65A-4808-8F1F-4AA11257EFE0"),
            Name = "Redirect",
            UsesDocuments = DocumentUsage.Never
        };

        private readonly Guid m_AttributeUrl = new Guid("B982467B-8000-4B81-BA27-30AC83B1395A");

        public override List<AvailableInput> GetAvailableInputs()
        {
            return new List<AvailableInput>
            {
                new AvailableInput {Id = m_AttributeUrl, Name = "Redirect URL", Required = true}
            };
        }

        public override bool SupportsUI()
        {
            return true;
        }

        public override bool SupportsRun()
        {
            return false;
        }

        public override void WriteHtml(ActionProperties properties, TextWriter writer)
        {
            try
            {
                // A missing input comes back as null, which is handled by the empty check below.
                var url = properties.GetInputValue<string>(m_AttributeUrl, null);

                if(string.IsNullOrEmpty(url))
                {
                    throw new ApplicationException("No URL provided for redirect action. Check action properties in Design.");
                }

                if (!url.StartsWith("http", StringComparison.OrdinalIgnoreCase)
                    && !url.StartsWith("file", StringComparison.OrdinalIgnoreCase)
                    && !url.StartsWith("ftp", StringComparison.OrdinalIgnoreCase)
                    && !url.StartsWith("/")
                    && !url.StartsWith(".."))
                {
                    url = "http://" + url;
                }

                // Hides the body, so the current page is not shown while the browser navigates
                // away.
                writer.Write("<style type=\"text/css\">body{display:none;}</style>");
                writer.Write("<script>window.location=");
                // JavaScriptEncode emits the address as a quoted, escaped JavaScript string
                // literal, which is why no quotes are written around it.
                writer.Write(Encoder.JavaScriptEncode(url));
                writer.Write("</script>");
            }
            catch (Exception ex)
            {
                // Any failure, including the missing-URL case, becomes a page message, and no
                // redirect script is written.
                properties.AddMessage(ex.Message, "Download Page Redirect Error");
            }
        }

        /// <summary>
        /// The action works only through WriteHtml, since SupportsRun is false; calling RunAsync
        /// throws.
        /// </summary>
        public override Task<ActionResult> RunAsync(ActionProperties properties)
        {
            throw new NotSupportedException();
        }
    }
}
