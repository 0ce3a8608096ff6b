using System;
using System.Collections.Generic;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Augments a <see cref="Question " /> class with the data needed to support the data source question type
    /// </summary>
    [Serializable()]
    public sealed class DatasourceQuestion : Question, IRepeatSource
    {
        public const string NONEVALUE = "None";
        public const string SKIPWITHOUTVALUE = "[SkipWithoutValue]";
        /// <summary>
        /// A data source question whose DataSourceGuid equals this value is treated as a wizard
        /// repeater. See IsQARepeater.
        /// </summary>
        public static Guid QARepeat = new Guid("6a4af944-0563-4c95-aba1-ddf2da4337b1");

        /// <summary>
        /// Initializes a new instance of the <see cref="DatasourceQuestion" /> class.
        /// </summary>
        /// <param name="questionGuid">Globally unique representation of the question - the question ID.</param>
        public DatasourceQuestion(Guid questionGuid)
            : base(questionGuid)
        {
            Init();
        }

        /// <summary>
        /// Gets or sets a value indicating whether this instance has custom display fields.
        /// </summary>
        /// <value><c>true</c> if this instance has custom display fields; otherwise, <c>false</c>.</value>
        public bool HasCustomDisplayFields { get; set; }

        /// <summary>
        /// Gets or sets the results ResultsPerPage.
        /// </summary>
        /// <value>The maximum results.</value>
        public int ResultsPerPage { get; set; } = 20;

        public bool SearchAll { get; set; } = true;

        /// <summary>
        /// Gets or sets the display field.
        /// NOTE: The user can specify this in source
        /// </summary>
        /// <value>The display field.</value>
        public string DisplayField { get; set; }

        public string AnswerDisplayField { get; set; }

        /// <summary>
        /// Gets or sets the display fields.
        /// NOTE: The data will be hard coded return
        /// </summary>
        /// <value>The display fields.</value>
        public List<DisplayField> DisplayFields { get; set; }

        /// <summary>
        /// Gets or sets the value field.
        /// NOTE: The user can specify this in source
        /// </summary>
        /// <value>The value field.</value>
        public string ValueField { get; set; }

        /// <summary>
        /// Gets or sets the repeat placeholders.
        /// NOTE: The data will be hard coded return from the framework
        /// </summary>
        /// <value>The repeat placeholders.</value>
        public List<PlaceholderReference> RepeatPlaceholders { get; set; }

        /// <summary>
        /// Gets or sets the sort fields used when returning the data
        /// Default is to use the first display field
        /// </summary>
        /// <value>The sort fields.</value>
        public List<SortField> SortFields { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether [allow user upload].
        /// </summary>
        /// <value><c>true</c> if [allow user upload]; otherwise, <c>false</c>.</value>
        public bool AllowUserUpload { get; set; }

        public bool IsDocumentRepeatSource { get; set; }
        /// <summary>
        /// What drives the repeat (None when it repeats on its own), and the item and attribute
        /// of that driver.
        /// </summary>
        public RepeatSourceType RepeatSourceType { get; set; }
        public Guid RepeatSourceGuid { get; set; }
        public Guid RepeatSourceAttributeGuid { get; set; }

        public Guid DataSourceGuid { get; set; }
        public Guid DataObjectGuid { get; set; }
        public Guid DataObjectTypeGuid { get; set; }

        /// <summary>
        /// Read the 2012 design for use in migration project
        /// </summary>
        /// <value>The width of the text box.</value>
        public int TextBoxWidth { get; set; }

        public Filter Filters { get; set; }

        public bool IsMergeSource { get; set; }

        public Guid DataSourceHierarchyGuid { get; set; }
        public string DataSourceRepeatXPath { get; set; }

        public DefaultValueType DefaultType { get; set; }

        /// <summary>
        /// These IRepeatSource members have no meaning for a data source. Every get and set throws
        /// NotSupportedException, so callers must check the type before using them.
        /// </summary>
        public String MaximumRepeats
        {
            get
            {
                throw new NotSupportedException();
            }

            set
            {
                throw new NotSupportedException();
            }
        }


        public String MinimumRepeats
        {
            get
            {
                throw new NotSupportedException();
            }

            set
            {
                throw new NotSupportedException();
            }
        }


        public bool CreateMinimumRepeats
        {
            get
            {
                throw new NotSupportedException();
            }

            set
            {
                throw new NotSupportedException();
            }
        }


        public Guid DatasourceQuestionDefaultGuid
        {
            get
            {
                throw new NotSupportedException();
            }

            set
            {
                throw new NotSupportedException();
            }
        }


        public bool IsEditableDrivenRepeat
        {
            get
            {
                throw new NotSupportedException();
            }

            set
            {
                throw new NotSupportedException();
            }
        }

        public bool LiveRefresh { get; set; }

        public Int32 RefreshPeriod { get; set; }

        public bool ShowFillDownButton
        {
            get
            {
                throw new NotSupportedException();
            }

            set
            {
                throw new NotSupportedException();
            }
        }


        /// <summary>
        /// This follows DataSourceHierarchyGuid links up to the question that has no parent. If a
        /// link names a question that is missing, or is not a data source, root becomes null and
        /// the next check throws. A cycle would loop forever.
        /// </summary>
        public DatasourceQuestion GetRootDatasourceQuestion(Wizard wizard)
        {
            DatasourceQuestion root = this;
            while(root.DataSourceHierarchyGuid != Guid.Empty)
            {
                root = wizard.FindQuestion(root.DataSourceHierarchyGuid) as DatasourceQuestion;
            }

            return root;
        }

        public string RepeatName { get; set; }

        public override QuestionType.QuestionTypeEnum QuestionTypeID
        {
            get
            {
                return QuestionType.QuestionTypeEnum.Datasource;
            }
        }

        public bool IsQARepeater
        {
            get
            {
                return DataSourceGuid == QARepeat;
            }
        }

        public string GroupingField { get; set; }
        public string NoResultsMessage { get; set; }

        private void Init()
        {
            HasCustomDisplayFields = false;
            DisplayType = QuestionDisplayType.Popup;
            DisplayFields = new List<Model.DisplayField>();
            SortFields = new List<SortField>();
            RepeatPlaceholders = new List<PlaceholderReference>();
        }

        /// <summary>
        /// Clones the question without answers.
        /// </summary>
        public override Question CloneWithoutAnswers(ref int nextQuestionId)
        {
            // The clone gets a new Guid and a fresh question id. RepeatPlaceholders and
            // NoResultsMessage are not copied here, so the clone starts with an empty placeholder
            // list.
            DatasourceQuestion clone = new DatasourceQuestion(Guid.NewGuid());
            CloneWithoutAnswers(ref nextQuestionId, clone);
            clone.HasCustomDisplayFields = HasCustomDisplayFields;
            clone.DataSourceGuid = DataSourceGuid;
            clone.DataObjectGuid = DataObjectGuid;
            clone.DataObjectTypeGuid = DataObjectTypeGuid;
            clone.DisplayField = DisplayField;
            clone.AnswerDisplayField = AnswerDisplayField;
            clone.ValueField = ValueField;
            clone.AllowUserUpload = AllowUserUpload;
            clone.IsDocumentRepeatSource = IsDocumentRepeatSource;
            clone.TextBoxWidth = TextBoxWidth;
            clone.DataSourceHierarchyGuid = DataSourceHierarchyGuid;
            clone.DataSourceRepeatXPath = DataSourceRepeatXPath;
            clone.DefaultType = DefaultType;
            clone.ResultsPerPage = ResultsPerPage;
            clone.SearchAll = SearchAll;
            clone.LiveRefresh = LiveRefresh;
            clone.RefreshPeriod = RefreshPeriod;
            clone.RepeatName = RepeatName;
            clone.GroupingField = GroupingField;

            // Display and sort fields are cloned one at a time, so the lists are not shared with
            // the source question.
            foreach (DisplayField field in DisplayFields)
            {
                clone.DisplayFields.Add(field.Clone());
            }

            foreach (SortField field in SortFields)
            {
                clone.SortFields.Add(field.Clone());
            }

            if (Filters != null)
            {
                // Clone(clone) sets each copied filter's Question to the clone.
                clone.Filters = (Filter)Filters.Clone(clone);
            }

            return clone;
        }

        /// <summary>
        /// A hidden data source question accepts any parent. So does a parent on another page,
        /// because only parents on this same page are restricted.
        /// </summary>
        public override bool IsValidParent(Question parent)
        {
            if (!Visibility)
            {
                return true;
            }
            else if (parent.Page.Questions.Contains(this))
            {
                switch (parent.QuestionTypeID)
                {
                    case QuestionType.QuestionTypeEnum.Datasource:
                        // && binds more tightly than ||. A data source parent is allowed if it
                        // uses multiple selection with button or filter display, or if it uses
                        // search display, or if it is hidden.
                        if (parent.SelectionType == SelectionType.Multiple
                            && (parent.DisplayType == QuestionDisplayType.Popup || parent.DisplayType == Model.QuestionDisplayType.Search)
                            || parent.DisplayType == QuestionDisplayType.Search || !parent.Visibility)
                            return true;
                        else
                            return false;
                    case QuestionType.QuestionTypeEnum.GroupLogic:
                    case QuestionType.QuestionTypeEnum.UserPrompt:
                    case QuestionType.QuestionTypeEnum.Variable:
                    case QuestionType.QuestionTypeEnum.Label:
                    case QuestionType.QuestionTypeEnum.Geolocation:
                    case QuestionType.QuestionTypeEnum.Numeric:
                        return true;
                    default:
                        return false;
                }
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// A merge source always counts as document enabled, whatever IsDocumentRepeatSource holds.
        /// The setter writes only IsDocumentRepeatSource.
        /// </summary>
        public bool IsDocumentEnabled
        {
            get
            {
                if (IsMergeSource)
                {
                    return true;
                }
                else
                {
                    return IsDocumentRepeatSource;
                }
            }
            set
            {
                IsDocumentRepeatSource = value;
            }
        }

        public bool IsContentEnabled
        {
            get
            {
                return RepeatPlaceholders.Count > 0;
            }
        }

        /// <summary>
        /// This is derived from other properties. The setter does nothing, so assigning a value has
        /// no effect.
        /// </summary>
        public bool IsRepeated
        {
            get
            {
                return IsDocumentEnabled || IsContentEnabled;
            }
            set
            {
            }
        }

        /// <summary>
        /// User entered filters count only when the question is visible and displayed as a filter.
        /// </summary>
        public bool HasUserEnteredFilters
        {
            get
            {
                if (Visibility && DisplayType == QuestionDisplayType.Search)
                {
                    return (HasUserEnteredFilterTypeRecursive(this.Filters));
                }
                else
                {
                    return false;
                }
            }
        }

        /// <summary>
        /// This searches the filter tree depth first and stops at the first user entered filter.
        /// The loop casts each sub clause to Filter.
        /// </summary>
        private bool HasUserEnteredFilterTypeRecursive(Filter filter)
        {
            if (filter == null)
            {
                return false;
            }
            else if (filter.ParentType == FilterParentType.UserEntered)
            {
                return true;
            }
            else
            {
                foreach (Filter subClause in filter.SubClauses)
                {
                    if (HasUserEnteredFilterTypeRecursive(subClause))
                    {
                        return true;
                    }
                }

                return false;
            }
        }
    }
}
