/*
 * Extends the model's content definition with layout settings (maximum size, unit, stretch flag)
 * and a per-instance GUID. It also adds a keyed collection that indexes definitions by their
 * definition GUID. Clone copies these extra values together with the inherited name, description,
 * GUID and item list into a new object.
 */
using System;
using System.Collections.ObjectModel;
using Cybevex.Model;

namespace Cybevex.QAWizard
{
    [Serializable]
    public class ContentDefinition : Cybevex.Model.ContentDefinition
    {
        /// <summary>
        /// Every new object gets a fresh GUID here, but Clone overwrites it with the source's
        /// value, so a clone shares its instance id with the original.
        /// </summary>
        private System.Guid m_ContentInstanceId = Guid.NewGuid();

        private float m_MaxHeight;
        private float m_MaxWidth;
        private UnitsOfMeasure m_UnitOfMeasure;
        private Boolean m_StretchToFit;

        #region Clone Methods

        public ContentDefinition Clone()
        {
            ContentDefinition cDef = new ContentDefinition();
            cDef.MaxHeight = MaxHeight;
            cDef.MaxWidth = MaxWidth;
            cDef.UnitOfMeasure = UnitOfMeasure;
            cDef.StretchToFit = StretchToFit;
            cDef.ContentInstanceId = ContentInstanceId;

            cDef.ContentDefinitionGuid = this.ContentDefinitionGuid;
            cDef.Description = this.Description;
            cDef.Name = this.Name;
            // If the inherited item list is null, the loop is skipped and no items are added to
            // the copy.
            if (base.ContentItems != null)
            {
                foreach (Cybevex.Model.ContentItem cItem in base.ContentItems)
                {
                    // The same item objects are added rather than clones, so an edit to an item
                    // shows through both definitions.
                    cDef.ContentItems.Add(cItem);
                }
            }

            return cDef;
        }

        public float MaxHeight
        {
            get
            {
                return m_MaxHeight;
            }
            set
            {
                m_MaxHeight = value;
            }
        }

        public float MaxWidth
        {
            get
            {
                return m_MaxWidth;
            }
            set
            {
                m_MaxWidth = value;
            }
        }

        public UnitsOfMeasure UnitOfMeasure
        {
            get
            {
                return m_UnitOfMeasure;
            }
            set
            {
                m_UnitOfMeasure = value;
            }
        }

        public Boolean StretchToFit
        {
            get { return m_StretchToFit; }
            set { m_StretchToFit = value; }
        }

        public Guid ContentInstanceId
        {
            get
            {
                return m_ContentInstanceId;
            }
            set
            {
                m_ContentInstanceId = value;
            }
        }

        #endregion
    }

    [Serializable]
    public class ContentDefinitions : KeyedCollection<Guid, ContentDefinition>
    {
        /// <summary>
        /// Clone keeps ContentDefinitionGuid, so an original and its clone have the same key, and
        /// KeyedCollection rejects the second one with ArgumentException.
        /// </summary>
        protected override Guid GetKeyForItem(ContentDefinition item)
        {
            return item.ContentDefinitionGuid;
        }
    }
}
