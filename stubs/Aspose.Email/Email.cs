// Stands in for Aspose.Email, which cannot be had here: only the members Cybevex's email action
// calls. MailMessage.Load takes the HTML part of an MHTML (MIME) archive as the body; SmtpClient
// sends through System.Net.Mail with the smtp settings of the configuration it is given.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Configuration;
using System.Text;
using System.Text.RegularExpressions;

namespace Aspose.Email
{
    public class License
    {
        /// <summary>
        /// The name is ignored and no license file is loaded, whereas Aspose.Email reads and
        /// applies the license file it names.
        /// </summary>
        public void SetLicense(string licenseName) { }
    }

    public class MhtmlLoadOptions { }

    public class MailAddress
    {
        public MailAddress(string address) : this(address, null) { }
        public MailAddress(string address, string displayName) { Address = address; DisplayName = displayName; }
        public string Address { get; }
        public string DisplayName { get; }
    }

    public class MailAddressCollection : List<MailAddress>
    {
        public void Add(string addresses)
        {
            foreach (var a in addresses.Split(new[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries))
                Add(new MailAddress(a.Trim()));
        }
    }

    public class Attachment
    {
        public Attachment(Stream contentStream, string name) { ContentStream = contentStream; Name = name; }
        public Stream ContentStream { get; }
        public string Name { get; }
    }

    public class MailMessage : IDisposable
    {
        public string Subject { get; set; }
        public string Body { get; set; }
        public MailAddress From { get; set; }
        public MailAddressCollection To { get; } = new MailAddressCollection();
        public MailAddressCollection CC { get; } = new MailAddressCollection();
        public MailAddressCollection Bcc { get; } = new MailAddressCollection();
        public MailAddressCollection ReplyToList { get; } = new MailAddressCollection();
        public List<Attachment> Attachments { get; } = new List<Attachment>();

        public static MailMessage Load(Stream stream, MhtmlLoadOptions options)
        {
            stream.Position = 0;
            string text = new StreamReader(stream).ReadToEnd();
            var msg = new MailMessage { Body = text };
            var boundary = Regex.Match(text, "boundary=\"?([^\";\\r\\n]+)\"?", RegexOptions.IgnoreCase);
            // Without a boundary, the whole text, MIME headers included, stays as the body;
            // subject, sender, recipients and attachments are never taken from the archive, while
            // Aspose.Email parses the headers into the message.
            if (!boundary.Success) return msg;
            foreach (var part in text.Split(new[] { "--" + boundary.Groups[1].Value }, StringSplitOptions.None))
            {
                int split = part.IndexOf("\r\n\r\n", StringComparison.Ordinal);
                int gap = 4;
                if (split < 0) { split = part.IndexOf("\n\n", StringComparison.Ordinal); gap = 2; }
                if (split < 0) continue;
                string headers = part.Substring(0, split), content = part.Substring(split + gap);
                if (headers.IndexOf("text/html", StringComparison.OrdinalIgnoreCase) < 0) continue;
                if (headers.IndexOf("quoted-printable", StringComparison.OrdinalIgnoreCase) >= 0)
                    content = DecodeQuotedPrintable(content);
                else if (headers.IndexOf("base64", StringComparison.OrdinalIgnoreCase) >= 0)
                    content = Encoding.UTF8.GetString(Convert.FromBase64String(content.Trim()));
                msg.Body = content;
                break;
            }
            return msg;
        }

        private static string DecodeQuotedPrintable(string value)
        {
            value = Regex.Replace(value, "=\r?\n", "");
            var bytes = new List<byte>();
            for (int i = 0; i < value.Length; i++)
            {
                if (value[i] == '=' && i + 2 < value.Length && Uri.IsHexDigit(value[i + 1]) && Uri.IsHexDigit(value[i + 2]))
                {
                    bytes.Add(Convert.ToByte(value.Substring(i + 1, 2), 16));
                    i += 2;
                }
                else bytes.AddRange(Encoding.UTF8.GetBytes(value[i].ToString()));
            }
            return Encoding.UTF8.GetString(bytes.ToArray());
        }

        public void Dispose() { }
    }
}

namespace Aspose.Email.Clients.Smtp
{
    public class SmtpClient : IDisposable
    {
        private readonly System.Net.Mail.SmtpClient m_Client = new System.Net.Mail.SmtpClient();

        public SmtpClient(System.Configuration.Configuration configuration)
        {
            var smtp = (configuration.GetSectionGroup("system.net/mailSettings") as MailSettingsSectionGroup)?.Smtp;
            if (smtp == null) return;
            m_Client.DeliveryMethod = smtp.DeliveryMethod;
            if (!string.IsNullOrEmpty(smtp.SpecifiedPickupDirectory?.PickupDirectoryLocation))
                m_Client.PickupDirectoryLocation = smtp.SpecifiedPickupDirectory.PickupDirectoryLocation;
            if (!string.IsNullOrEmpty(smtp.Network?.Host))
            {
                m_Client.Host = smtp.Network.Host;
                m_Client.Port = smtp.Network.Port;
                m_Client.EnableSsl = smtp.Network.EnableSsl;
                if (!string.IsNullOrEmpty(smtp.Network.UserName))
                    m_Client.Credentials = new System.Net.NetworkCredential(smtp.Network.UserName, smtp.Network.Password);
            }
        }

        public void Send(MailMessage message)
        {
            using (var mail = new System.Net.Mail.MailMessage())
            {
                mail.From = new System.Net.Mail.MailAddress(message.From.Address, message.From.DisplayName);
                mail.Subject = message.Subject;
                mail.Body = message.Body;
                // Body is always sent as HTML here; in Aspose.Email, Body is the plain-text body
                // and HtmlBody the HTML one, which this stub lacks.
                mail.IsBodyHtml = true;
                // Only addresses are copied, so recipients' display names are dropped, while
                // Aspose.Email sends them.
                foreach (var a in message.To) mail.To.Add(a.Address);
                foreach (var a in message.CC) mail.CC.Add(a.Address);
                foreach (var a in message.Bcc) mail.Bcc.Add(a.Address);
                foreach (var a in message.ReplyToList) mail.ReplyToList.Add(a.Address);
                foreach (var a in message.Attachments)
                {
                    a.ContentStream.Position = 0;
                    mail.Attachments.Add(new System.Net.Mail.Attachment(a.ContentStream, a.Name));
                }
                m_Client.Send(mail);
            }
        }

        public void Dispose() { m_Client.Dispose(); }
    }
}
