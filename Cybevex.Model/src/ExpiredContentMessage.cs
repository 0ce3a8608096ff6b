/*
 * Warning message naming an expired content item and its expiry date, and keeping the item itself
 * on the message.
 */
using System;
using System.Globalization;

namespace Cybevex.Model
{
    [Serializable]
    public class ExpiredContentMessage : Message
    {
        public ExpiredContentMessage()
        {
        }

        public ExpiredContentMessage(ContentItem content)
        {
            // The date uses the current thread culture's short date pattern, so the text differs
            // by culture; a null content throws NullReferenceException.
            this.Description = "Content Item \"" + content.Name + "\" expired on " + content.ExpiryDate.ToString(DateTimeFormatInfo.CurrentInfo.ShortDatePattern);
            this.Severity = MessageLevel.Warning;
            this.ExpiredContent = content;
        }

        public ContentItem ExpiredContent { get; set; }
    }
}
