/*
 * Describes a content item placed in the design, together with its image settings. ImageSettings
 * is created on first read and has no setter, so Clone fills the copy's settings through a nested
 * object initializer instead of assigning a new object.
 */
using System;
namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public class ContentItem
    {
        public Guid ContentItemGuid { get; set; }
        public Guid ContentInstanceId { get; set; }
        public string AttachmentName { get; set; }
        public Model.ContentType ContentTypeId { get; set; }
        public bool KeepSourceFormatting { get; set; }

        private ImageSettings m_ImageSettings;
        public ImageSettings ImageSettings
        {
            get
            {
                if (m_ImageSettings == null)
                {
                    m_ImageSettings = new ImageSettings();
                }
                return m_ImageSettings;
            }
        }

        public ContentItem()
        {
            // Each new item gets a fresh ContentInstanceId, but Clone then overwrites it with the
            // source's value, so a clone keeps the same instance id.
            ContentInstanceId = System.Guid.NewGuid();
        }

        public ContentItem Clone()
        {
            // The nested initializer reads this.ImageSettings, which creates the source's settings
            // if none existed, and writes the five values into the clone's own settings object.
            return new ContentItem()
            {
                ContentItemGuid = ContentItemGuid,
                ImageSettings = { MaxHeight = this.ImageSettings.MaxHeight, MaxWidth = this.ImageSettings.MaxWidth, UnitOfMeasure = this.ImageSettings.UnitOfMeasure, StretchToFit = this.ImageSettings.StretchToFit, AlternativeText = this.ImageSettings.AlternativeText },
                ContentInstanceId = ContentInstanceId,
                AttachmentName = AttachmentName,
                ContentTypeId = ContentTypeId,
                KeepSourceFormatting = KeepSourceFormatting
            };
        }
    }
}
