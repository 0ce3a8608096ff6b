/*
 * Extends the model's content item with an answer link, layout settings, an attachment name and a
 * per-instance GUID. Clone copies these values and the inherited fields into a new item. A static
 * helper loads a text item's stored text and resolves the references in it against a question's
 * wizard state.
 */
using System;
using Cybevex.Model;
using Cybevex.Library;

namespace Cybevex.QAWizard
{
    [Serializable]
    public class ContentItem : Cybevex.Model.ContentItem
    {
        /// <summary>
        /// Each new object gets its own GUID, but Clone replaces it with the source's value, so
        /// clones share the same instance id.
        /// </summary>
        public System.Guid ContentInstanceId = Guid.NewGuid ();
        public Guid AnswerGuid;

        public float MaxHeight;
        public float MaxWidth;
        public UnitsOfMeasure UnitOfMeasure;
        public Boolean StretchToFit;
        public string AttachmentName;

        public ContentItem Clone()
        {
            ContentItem cItem = new ContentItem();
            cItem.AnswerGuid = AnswerGuid;
            cItem.MaxHeight = MaxHeight;
            cItem.MaxWidth = MaxWidth;
            cItem.UnitOfMeasure = UnitOfMeasure;
            cItem.StretchToFit = StretchToFit;
            cItem.ContentInstanceId = ContentInstanceId;
            cItem.AttachmentName = AttachmentName;
            cItem.BusinessUnitGuid = this.BusinessUnitGuid;
            cItem.ContentTypeId = this.ContentTypeId;
            cItem.Name = this.Name;
            cItem.Description = this.Description;
            cItem.ContentItemGuid = this.ContentItemGuid;
            cItem.ContentDataGuid = this.ContentDataGuid;
            cItem.SizeScale = this.SizeScale;
            cItem.CategoryId = this.CategoryId;
            cItem.ProviderName = this.ProviderName;
            cItem.ReferenceId = this.ReferenceId;
            cItem.IsIndexed = this.IsIndexed;
            return cItem;
        }

        /// <summary>
        /// Retrieves evaluated content for text content item type.
        /// </summary>
        /// <param name="contentItem">Content item</param>
        /// <param name="connectionString">Library connection string</param>
        /// <param name="q">Question for context</param>
        public static string GetTextEvaluateReferences(Cybevex.Model.ContentItem contentItem, string connectionString, Question q)
        {
            // Any non-text content type returns an empty string rather than null.
            if (contentItem.ContentTypeId != ContentType.Text)
            {
                return String.Empty;
            }

            // The text is fetched using the provider name, the connection string and the item GUID
            // as a string. It is then evaluated against the question's wizard, property state
            // store and template GUID. The cast throws InvalidCastException if the result is not a
            // string.
            return (string)AnswerExpressionBuilder.EvaluateValidReferences(
                LibraryService.GetText(contentItem.ProviderName, connectionString, contentItem.ContentItemGuid.ToString()),
                q.Wizard,
                q.PropertyStateStore,
                q.Wizard.TemplateGuid);
        }

    }
}
