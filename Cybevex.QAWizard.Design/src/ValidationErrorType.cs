/*
 * Lists the error codes validation can report, numbered 0 to 69 with no gaps, where None (0), the
 * default value, means no error. Values are explicit, so a new code needs an unused number, and
 * renumbering an existing member changes what any stored number means.
 */
using System;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
	/// <summary>
	/// Validation Error Type
	/// </summary>
	public enum ValidationErrorType
	{
		None = 0,
		PlaceholderNotFound = 1,
		ContentItemNotFound = 2,
		DataSourceNotFound = 3,
		DataObjectNotFound = 4,
		DataFieldNotFound = 5,
		BadFormulaReference = 6,
		InvalidDynamicAnswering = 7,
		InvalidParentQuestionOrder = 8,
		InvalidParentQuestionSamePage = 9,
		AnswerNotFound = 10,
		NoDisplayField = 11,
		InvalidDataFilter = 12,
		InvalidDisplayField = 13,
		InvalidSortField = 14,
		BadFormula = 15,
		PlaceholderFromRemovedDocument = 16,
		/// <summary>
		/// Codes 17 to 24 pair up per property: the BadFormulaReference form comes first, then the
		/// BadFormula form, so 17 and 18 both concern a default value.
		/// </summary>
		BadFormulaReferenceDefaultValue = 17,
		BadFormulaDefaultValue = 18,
		BadFormulaReferenceRepeatTitle = 19,
		BadFormulaRepeatTitle = 20,
		BadFormulaReferenceSectionDescription = 21,
		BadFormulaSectionDescription = 22,
		BadFormulaReferenceQuestionText = 23,
		BadFormulaQuestionText = 24,
		/// <summary>
		/// Codes 25 to 28 have only a Reference form, with no plain BadFormula partner.
		/// </summary>
		BadFormulaReferenceValidationValue = 25,
		BadFormulaReferenceEscalationAttribute = 26,
		BadFormulaReferenceMaximumRepeats = 27,
		BadFormulaReferenceMinimumRepeats = 28,
		ParentAnswerDeleted = 29,
		/// <summary>
		/// Codes 30 to 32 are the rule counterparts of codes 8, 29 and 6.
		/// </summary>
		InvalidParentQuestionOrderRule = 30,
		ParentAnswerDeletedRule = 31,
		BadFormulaReferenceRule = 32,
		BadFormulaReferenceMessage = 33,
        BadFormulaRule = 34,
        InvalidParentQuestion = 35,
        DuplicateUniqueLabel = 36,
        ContentFolderDeleted = 37,
        ContentItemOnVisibleContentLibrary = 38,
        ExternalPlaceholderNotInContentItem = 39,
        RepeatPlaceholderNotFound = 40,
        /// <summary>
        /// Codes 41 to 44 cover formulas in the finish page's button text, generating text and
        /// titles.
        /// </summary>
        BadFormulaFinishGenerateButtonText = 41,
        BadFormulaFinishGeneratingText = 42,
        BadFormulaFinishDownloadPageTitle = 43,
        BadFormulaFinishPageTitle = 44,
        InvalidParentAction = 45,
        InvalidParentState = 46,
        InvalidActionOrder = 47,
        RequiredAttributeNotFound = 48,
        RequiredEscalationAttributeNotFound = 49,
        ActionNotFound = 50,
        ParentQuestionDeleted = 51,
        NoRepeaterDefined = 52,
        InvalidActionDocument = 53,
        BadFormulaAction = 54,
        WorkflowQuestionReferenceIsRepeated = 55,
        WorkflowParentQuestionDeleted = 56,
        RepeatPlaceholderAlreadyUsed = 57,
        BadFormulaCustomInput = 58,
        InvalidParentInput = 59,
        InvalidParentFragment = 60,
        InvalidParentOutput = 61,
        BadFormulaFragmentInput = 62,
        OutputNotFoundInFragment = 63,
		BadUniqueField = 64,
		BadOnlineRedirectMessage = 65,
		BadOfflineRedirectMessage = 66,
        ResponseMetadataFieldNotFound = 67,
        ResponseMetadataFieldHasRepeatingParent = 68,
        BadFormulaDisplayField = 69
	}
}
