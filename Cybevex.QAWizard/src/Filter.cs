using System;
using Cybevex.Model;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// A runtime data source filter: wraps a design filter and holds the value its parent
    /// (question, input, constant or user entry) currently gives.
    /// </summary>
    [Serializable]
    public class Filter : Clause
    {
        private readonly Design.Filter m_FilterModel;

        public Filter(Design.Filter filterModel)
        {
            m_FilterModel = filterModel;
            if (filterModel.ParentType == Design.FilterParentType.Constant)
            {
                Value = filterModel.ConstantValue;
            }

            if (filterModel.HasSubClauses)
            {
                foreach (Design.Filter subFilter in filterModel.SubClauses)
                {
                    SubClauses.Add(new Filter(subFilter));
                }
            }
        }

        public Design.Filter FilterModel
        {
            get { return m_FilterModel; }
        }

        /// <summary>
        /// The value the filter compares the field with.
        /// </summary>
        public string Value { get; set; }

        /// <summary>
        /// The input an Input filter reads its value from.
        /// </summary>
        public Guid InputGuid
        {
            get { return m_FilterModel.ParentItemGuid; }
        }

        public void SetParents(WizardFragment wizardFragment, DatasourceQuestion question)
        {
            SetParents(wizardFragment, question, null);
        }

        /// <summary>
        /// Hooks the question's filter handlers to the question or input each filter reads,
        /// for the given changed repeat row (or all rows when null).
        /// </summary>
        public void SetParents(WizardFragment wizardFragment, DatasourceQuestion question, RepeatRow changedRow)
        {
            foreach (Filter subFilter in SubClauses)
            {
                subFilter.SetParents(wizardFragment, question, changedRow);
            }

            if (m_FilterModel.Type != ClauseType.Comparison)
            {
                return;
            }

            if (m_FilterModel.ParentType == Design.FilterParentType.Input)
            {
                RoutingOption referencedInput;
                wizardFragment.WireInput(InputGuid, question.LayoutRepeatParent, question.FilterParent_ValueChanged,
                    question.FilterParent_RepeatModified, null, changedRow, out referencedInput, false);
            }
            else if (m_FilterModel.ParentType == Design.FilterParentType.Reference && m_FilterModel.ParentItemGuid != Guid.Empty)
            {
                Question parentQuestion = wizardFragment.FindQuestion(m_FilterModel.ParentItemGuid, changedRow ?? question.LayoutRepeatParent);
                if (parentQuestion != null)
                {
                    Answer parentAnswer = m_FilterModel.ParentAttributeGuid != Guid.Empty ? parentQuestion.Answers.FindAnswer(m_FilterModel.ParentAttributeGuid) : null;
                    WizardFragment.SubscribeToChangedEvents(parentQuestion, question.FilterParent_ValueChanged, question.FindPage(),
                        parentAnswer, question, question.LayoutRepeatParent, question.FilterParent_RepeatModified, null, question.IsRealtimeParentQuestion);
                }
            }
        }

        public override Clause Clone(RepeatRow layoutRepeatParent)
        {
            Filter result = new Filter(m_FilterModel);
            CopyValues(this, result);
            return result;
        }

        private static void CopyValues(Filter source, Filter target)
        {
            target.Value = source.Value;
            for (int i = 0; i < source.SubClauses.Count; i++)
            {
                CopyValues((Filter)source.SubClauses[i], (Filter)target.SubClauses[i]);
            }
        }

        /// <summary>
        /// The filter as the data layer takes it, with the values resolved so far.
        /// </summary>
        public DataFilter CloneAsDataFilter()
        {
            DataFilter dataFilter = new DataFilter
            {
                DataFilterType = m_FilterModel.Type,
                CompareType = m_FilterModel.ComparisonType,
                FieldName = m_FilterModel.FieldName,
                FieldValue = Value
            };

            foreach (Filter subFilter in SubClauses)
            {
                dataFilter.SubFilters.Add(subFilter.CloneAsDataFilter());
            }

            return dataFilter;
        }
    }
}
