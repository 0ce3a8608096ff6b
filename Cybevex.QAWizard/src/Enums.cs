/*
 * Declares the serializable enums for answer kinds, barcodes, charts, clause comparisons, data
 * conversion, layout, repeaters, workflow transitions and validation errors, plus three interfaces
 * and two event delegates. Because the enums are serializable, each member's numeric value is what
 * gets stored, so renumbering a member changes how saved data reads back. Several enums set
 * explicit numbers that are out of order, and some give two names the same number. The two
 * delegates pass a PropertyState alongside the usual sender and event arguments, and WizardState
 * implements IWizardPropertyStateAccess.
 */
using System;
using System.Collections.Generic;

namespace Cybevex.QAWizard
{
	[Serializable()]
	public enum ActionResultType
	{
		/// <summary>
		/// NotRun is the zero member, so an unset ActionResultType field defaults to NotRun rather
		/// than to Success or Fail.
		/// </summary>
		Success = 1,
		Fail = -1,
		NotRun = 0
	}

	[Serializable()]
	public enum AnswerType
	{
		Logic,
		Style
	}

	[Serializable()]
	public enum AustraliaPostBarcodeType
	{
		None = 0,
		Standard = 11,
		ReplyPaid = 45,
		Customer2 = 59,
		Customer3 = 62,
		Routing = 0x57,
		Redirection = 92
	}

	[Serializable()]
	public enum BarcodeCodeLocation
	{
		Above,
		Below,
		None
	}

	/// <summary>
	/// Backed by long. None is -1, so default(BarcodeType) is 0, which is Codabar, not None.
	/// Code128 and EAN128 both equal 22, and ITF14 and Postnet both equal 17, so either name in a
	/// pair parses to the same value, and turning that value back into text gives one name for
	/// both.
	/// </summary>
	[Serializable()]
	public enum BarcodeType : long
	{
		None = -1,
		Codabar = 0,
		Code11 = 1,
		Code128 = 22,
		Code39Extended = 3,
		Code93Extended = 4,
		DataMatrix = 10,
		EAN13 = 12,
		EAN8 = 13,
		Interleaved2of5 = 5,
		ITF14 = 17,
		Pdf417 = 15,
		Planet = 16,
		Postnet = 17,
		QR = 18,
		UPCA = 19,
		UPCE = 20,
		Code39Standard = 6,
		Code93Standard = 7,
		MSI = 8,
		Standard2of5 = 9,
		BooklandEAN = 21,
		EAN128 = 22,
		Aztec = 23,
		EAN14 = 26,
		SSCC18 = 42,
		MacroPdf417 = 24,
		OneCode = 28,
		AustraliaPost = 29,
		Matrix2of5 = 31,
		DeutschePostIdentcode = 32,
		PZN = 33,
		ItalianPost25 = 34,
		IATA2of5 = 35,
		RM4SCC = 30,
		VIN = 36,
		OPC = 38,
		DeutschePostLeitcode = 37,
		ITF6 = 39
	}

	[Serializable()]
	public enum ChartBorderlineDashStyle
	{
		Dash = 1,
		Dot = 4,
		NotSet = 0,
		Solid = 5
	}

	[Serializable()]
	public enum ChartColourPalette
	{
		None = 0,
		/// <summary>
		/// Default and Pastel both equal 5, so a stored Default cannot be told apart from Pastel
		/// once it is read back.
		/// </summary>
		Default = 5,
		Berry = 8,
		BrightPastel = 1,
		Chocolate = 9,
		EarthTones = 6,
		Excel = 3,
		Fire = 10,
		GrayScale = 2,
		Light = 4,
		Pastel = 5,
		SeaGreen = 11,
		SemiTransparent = 7
	}

	[Serializable()]
	public enum ChartType
	{
		Bar = 7,
		Column = 10,
		Line = 3,
		Pie = 0x11,
		Point = 0
	}

	[Serializable()]
	public enum ClauseComparisonType
	{
		/// <summary>
		/// Members are listed out of numeric order, and it is the numbers that are stored. No
		/// member uses 0, 2 or 3, so default(ClauseComparisonType) matches no named member.
		/// </summary>
		Is = 10,
		IsNot = 11,
		Equals = 1,
		IsNotEqual = 9,
		GreaterThan = 5,
		LessThan = 7,
		GreaterThanOrEquals = 6,
		LessThanOrEquals = 8,
		Contains = 4
	}

	[Serializable()]
	public enum ConditionParentType
	{
		Reference,
		State,
		Action
	}

	[Serializable()]
	public enum DataConvertType
	{
		None = 0,
		Date = 1,
		Number = 2,
		Image = 3,
		Text = 4,
		Html = 5
	}

	[Serializable()]
	public enum Docking
	{
		Bottom = 2,
		Left = 3,
		Right = 1,
		Top = 0
	}

	[Serializable()]
	public enum GenerateButtonLocation
	{
		BottomMiddle_Default,
		TopRight,
		Both
	}

	/// <summary>
	/// Layout is exposed as a List, so callers can add nodes to a container, while ILayoutStructure
	/// exposes its Items as an array.
	/// </summary>
	public interface ILayoutContainer
	{
		PropertyState PropertyStateStore { get; set; }
		List<ILayoutNode> Layout { get; }
	}

	public interface ILayoutStructure
	{
		PropertyState PropertyStateStore { get; set; }
		ILayoutNode[] Items { get; }
	}

	public interface IWizardPropertyStateAccess
	{
		void AddChildRepeat(RepeatingPropertyState state);
		List<InternalPropertyState> GetChildRepeatState(RepeatingPropertyState state);
		List<RepeatingPropertyState> ChildRepeats { get; set; }
	}

	[Serializable()]
	public enum RepeaterChoice
	{
		NotRepeated = 0,
		AtLeastOne = 1,
		Every = 2
	}

	[Serializable()]
	public enum RuleParentType
	{
		Reference,
		Formula,
		Aggregate
	}

	[Serializable()]
	public enum StateTransitionSendTo
	{
		/// <summary>
		/// Creator is pinned to 0 and the rest count up implicitly, so Previous is 1 and Search is
		/// 4.
		/// </summary>
		Creator = 0,
		Previous,
		FixedUser,
		FixedGroup,
		Search
	}

	[Serializable()]
	public enum StateTransitionType
	{
		Single = 0,
		Concurrent
	}

	[Serializable()]
	public enum StringAlignment
	{
		// The text is aligned so that it is near the origin position of the
		// bounding rectangle. For horizontally readable text, this is the left
		// side of the rectangle; for right-to-left text it is the right side.
		Near = 0,
		// The text is aligned in the centre of the bounding rectangle.
		Center = 1,
		// The text is aligned so that it is far from the origin position of the
		// bounding rectangle. For horizontally readable text, this is the right
		// side of the rectangle; for right-to-left text it is the left side.
		Far = 2
	}

	[Serializable()]
	public enum TextPosition
	{
		Top = 0,
		Left,
		None
	}

	[Serializable()]
	public enum ValidationErrorType
	{
		/// <summary>
		/// Values run from 0 to 46 with no gaps, and each one is set explicitly.
		/// </summary>
		PlaceholderNotFound = 0,
		ContentItemNotFound = 1,
		DataSourceNotFound = 2,
		DataObjectNotFound = 3,
		DataFieldNotFound = 4,
		BadFormulaReference = 5,
		InvalidDynamicAnswering = 6,
		InvalidParentQuestionOrder = 7,
		InvalidParentQuestionSameGroup = 8,
		AnswerNotFound = 9,
		NoDisplayField = 10,
		InvalidDataFilter = 11,
		InvalidSortField = 12,
		BadFormula = 13,
		PlaceholderFromRemovedDocument = 14,
		BadFormulaReferenceDefaultValue = 15,
		BadFormulaDefaultValue = 16,
		BadFormulaReferenceRepeatTitle = 17,
		BadFormulaRepeatTitle = 18,
		BadFormulaReferenceSectionDescription = 19,
		BadFormulaSectionDescription = 20,
		BadFormulaReferenceQuestionText = 21,
		BadFormulaQuestionText = 22,
		ParentAnswerDeleted = 23,
		InvalidParentQuestionOrderRule = 24,
		ParentAnswerDeletedRule = 25,
		BadFormulaReferenceRule = 26,
		BadFormulaRule = 27,
		InvalidParentQuestion = 28,
		DuplicateUniqueLabel = 29,
		ContentFolderDeleted = 30,
		ContentItemOnVisibleContentLibrary = 31,
		ExternalPlaceholderNotInContentItem = 32,
		RepeatPlaceholderNotFound = 33,
		BadFormulaFinishGenerateButtonText = 34,
		BadFormulaFinishGeneratingText = 35,
		BadFormulaFinishDownloadPageTitle = 36,
		BadFormulaFinishPageTitle = 37,
		InvalidParentAction = 38,
		InvalidParentState = 39,
		InvalidActionOrder = 40,
		RequiredAttributeNotFound = 41,
		ActionNotFound = 42,
		ParentQuestionDeleted = 43,
		NoRepeaterDefined = 44,
		InvalidActionDocument = 45,
		BadFormulaAction = 46
	}

	[Serializable()]
	public enum WidthType
	{
		/// <summary>
		/// No member equals 0, so default(WidthType) is not a named width type.
		/// </summary>
		Percentage = 0x7,
		Pixel = 0x1
	}

	/// <summary>
	/// Both handlers receive a PropertyState as a third argument, after the standard sender and
	/// event arguments.
	/// </summary>
	public delegate void SelectedChangedEventHandler(object sender, SelectedEventArgs e, PropertyState state);
	public delegate void ValuesChangedEventHandler(object sender, ValuesEventArgs e, PropertyState state);
}
