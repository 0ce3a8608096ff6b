/*
 * Renders a configured heading and message as HTML table rows for an action that has a UI but
 * cannot be run. WriteHtml reads the heading and message for the current UI culture, reads the
 * font inputs nested under Message, checks the size and message, and passes plain values to
 * DownloadPageMessageActionUI.RenderUI, which writes the markup to the supplied writer. Any
 * exception is turned into a message on the properties rather than propagating, so a bad
 * configuration gives an error entry instead of a broken page.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Threading.Tasks;
using Cybevex.Extension;
using Cybevex.Model;
using Cybevex.Common;
using Cybevex.QAWizard;
using System.Drawing;
using System.Text.RegularExpressions;
using Microsoft.Security.Application;
using Cybevex.Extension.Action;
using System.Web.Hosting;
using Cybevex.Controller;
using ValueTypes = Cybevex.Extension.Action.ValueTypes;

namespace Cybevex.Extension.ActionBuiltin
{
    class DownloadPageMessageAction : ActionConnector
    {
        /// <summary>
        /// Input identifiers used both when publishing inputs in GetAvailableInputs and when
        /// reading values in WriteHtml, so the two places must keep using the same Guids.
        /// </summary>
        readonly Guid m_AttributeHeading = new Guid("D0873C6F-1FED-4CAD-8F36-46871B88E01A");
        readonly Guid m_AttributeMessage = new Guid("B8BC1B2B-50C4-4DD4-B902-E6C18EB53318");
        readonly Guid m_AttributeFontName = new Guid("C9DEB5A7-B4C6-452F-9A29-219726B59E32");
        readonly Guid m_AttributeFontColour = new Guid("E3697D97-560F-4C7A-B9F9-C5574DD97131");
        readonly Guid m_AttributeFontSize = new Guid("FEF0DC97-6284-4FDB-B207-7814B5794FAD");
        readonly Guid m_AttributeFontBold = new Guid("1C110C99-ABEF-488A-9D60-F90FCD369B98");
        readonly Guid m_AttributeFontItalic = new Guid("2EA53BDA-1695-40A3-88F6-7D5C3C4763C6");

        /// <summary>
        /// UsesDocuments is Never, matching that no method here reads properties.Documents.
        /// </summary>
        public override ExtensionIdentity ExtensionIdentity { get; protected set; } = new ExtensionIdentity()
        {
            Id = new Guid("AF6B7A2C-7DED-449B-B706-13B60DE5BE86"),
            Name = "Display Message",
            UsesDocuments = DocumentUsage.Never
        };

        /// <summary>
        /// The five font inputs are child inputs of Message. Only Bold and Italic are typed
        /// Boolean; name, colour and size arrive as strings and are parsed in WriteHtml and
        /// RenderUI.
        /// </summary>
        public override List<AvailableInput> GetAvailableInputs()
        {
            return new List<AvailableInput>() {
                new AvailableInput() {
                    Id = m_AttributeHeading,
                    Name = "Heading",
                    AllowTranslation = true
                },
                new AvailableInput() {
                    Id = m_AttributeMessage,
                    Name = "Message",
                    Required = true,
                    AllowTranslation = true,
                    ChildInputs = new List<AvailableInput>() {
                        new AvailableInput() {
                            Id = m_AttributeFontName,
                            Name = "Font Name"
                        },
                        new AvailableInput() {
                            Id = m_AttributeFontColour,
                            Name = "Font Colour"
                        },
                        new AvailableInput() {
                            Id = m_AttributeFontSize,
                            Name = "Font Size"
                        },
                        new AvailableInput() {
                            Id = m_AttributeFontBold,
                            Name = "Font Bold",
                            ValueType = ValueTypes.Boolean
                        },
                        new AvailableInput() {
                            Id = m_AttributeFontItalic,
                            Name = "Font Italic",
                            ValueType = ValueTypes.Boolean
                        }
                    }
                }
            };
        }

        public override bool SupportsUI()
        {
            return true;
        }

        /// <summary>
        /// Reports that the action cannot be run. Its work happens in WriteHtml, and RunAsync only
        /// throws.
        /// </summary>
        public override bool SupportsRun()
        {
            return false;
        }

        public override void WriteHtml(ActionProperties properties, TextWriter writer)
        {
            // Stays 0 when no size is configured. RenderUI treats 0 as meaning no font-size, so an
            // explicit "0pt" also emits no size.
            int fontSize = 0;

            try
            {
                var ci = CultureInfo.CurrentUICulture;
                // Heading and message are read for the current UI culture because both inputs
                // allow translation; the font inputs are read without a culture.
                var heading = properties.GetInputValue<string>(m_AttributeHeading, null, ci);
                var message = properties.GetInputValue<string>(m_AttributeMessage, null, ci);
                var fontName = properties.GetInputValue<string>(m_AttributeFontName, null);
                var fontColour = properties.GetInputValue<string>(m_AttributeFontColour, null);
                var strFontSize = properties.GetInputValue<string>(m_AttributeFontSize, null);
                // Bold and italic default to false when unset.
                var fontBold = properties.GetInputValue<bool>(m_AttributeFontBold, false);
                var fontItalic = properties.GetInputValue<bool>(m_AttributeFontItalic, false);
                // Lower-cases, then trims any run of the characters 'p' and 't' from both ends,
                // then trims whitespace. For example, "12PT" becomes "12" and "12 pt" becomes "12
                // " and then "12". A non-numeric remainder such as "large" throws.
                if (strFontSize != null && !int.TryParse(strFontSize.ToLower().Trim("pt".ToCharArray()).Trim(), out fontSize))
                    throw new ApplicationException("Invalid font size. Check action properties in Design.");

                // Checked after the font size, so a bad size is the error reported even when the
                // message is also missing.
                if (string.IsNullOrEmpty(message))
                    throw new ApplicationException("No Download Page message supplied. Check action properties in Design.");

                DownloadPageMessageActionUI.RenderUI(heading, message, fontName, fontColour, fontSize, fontBold, fontItalic, writer);
            }
            catch (Exception ex)
            {
                // When validation fails, nothing has been written to the writer at this point,
                // because RenderUI is only reached after both checks pass.
                properties.AddMessage(ex.Message, "Download Page Message Action Error");
            }
        }

        public override Task<ActionResult> RunAsync(ActionProperties properties)
        {
            throw new NotImplementedException();
        }
    }

    class DownloadPageMessageActionUI
    {
        /// <summary>
        /// Emits tr elements, so the output belongs inside a table. Heading and message go through
        /// HtmlParsing.Sanitize and the font name is attribute-encoded. The colour is re-emitted
        /// from a parsed Color, and the size is an int, so no raw input string is placed in the
        /// style attribute.
        /// </summary>
        internal static void RenderUI(string heading, string message, string fontName, string fontColour, int fontSize, bool fontBold, bool fontItalic, TextWriter writer)
        {
            if (!string.IsNullOrEmpty(heading))
            {
                writer.Write("<tr><td class=\"cell-heading\">");
                writer.Write(HtmlParsing.Sanitize(heading));
                writer.Write("</td></tr>");
            }

            writer.Write("<tr><td class=\"cell-normal\">");

            // CSS declarations accumulate here. If the string is still empty after every check, no
            // span wrapper is written.
            var style = "";
            if (!string.IsNullOrEmpty(fontName))
            {
                style += "font-family:" + Encoder.HtmlAttributeEncode(fontName) + ";";
            }
            if (!string.IsNullOrEmpty(fontColour))
            {
                // Matches '#' followed by exactly three or six hex digits, such as "#f00" or
                // "#FF0000". Anything else is treated as a colour name.
                var r = new Regex("^#(([a-fA-F0-9]){3}){1,2}$");

                Color colour;

                if (r.IsMatch(fontColour))
                {
                    colour = ColorTranslator.FromHtml(fontColour);
                }
                else
                {
                    // System.Drawing resolves known names such as "Red". An unrecognised name
                    // gives a colour whose ARGB value is 0 instead of an exception.
                    colour = Color.FromName(fontColour);
                }

                // Going through ToArgb normalises both input forms: "#f00" and "Red" both give
                // ARGB FFFF0000 and so the same output.
                style += "color:" + Functions.ArgbToHex(colour.ToArgb()) + ";";
            }
            if (fontSize != default(int))
            {
                style += "font-size:" + fontSize.ToString() + "pt;";
            }
            if (fontBold)
            {
                style += "font-weight:bold;";
            }
            if (fontItalic)
            {
                style += "font-style:italic";
            }

            // The span is opened here and closed below under the same condition, so the tags stay
            // balanced.
            if (!string.IsNullOrEmpty(style))
            {
                writer.Write("<span style=\"");
                writer.Write(style);
                writer.Write("\">");
            }

            writer.Write(HtmlParsing.Sanitize(message));

            if (!string.IsNullOrEmpty(style))
            {
                writer.Write("</span>");
            }

            writer.Write("</td></tr>");
        }
    }
}
