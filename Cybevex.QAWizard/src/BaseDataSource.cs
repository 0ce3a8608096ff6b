/*
 * Supplies the shared row lookup and selection logic for question data sources. Subclasses provide
 * fetching, reader handling, caching and cloning through the abstract GetData and related members.
 * A column read first settles on a row index, taken from an explicit index, a repeat row or the
 * question's SelectedIndex, and then reads that row of the IDataResult that GetData returns. The
 * special names [rownumber] and [rowcount] are answered without a column lookup. Answer-file
 * values are turned back into row indices by scanning GetData(false) for a matching key column,
 * and the result is written to Question.SelectedIndex or SelectedIndices. The cached datasets
 * carry key lists, which CompareKeys compares and CloneInternal copies.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;
using System.Xml.XPath;
using Microsoft.Practices.ServiceLocation;
using Cybevex.Common.Extensions;
using Cybevex.Model;
using Cybevex.QAWizard.Design;

namespace Cybevex.QAWizard
{
	[Serializable]
	public abstract class BaseDataSource : IDataSource
	{
		/// <summary>
		/// Single value recorded by SetIndexByValue; CloneInternal carries it over to clones.
		/// </summary>
		protected string m_ValueFromAnswerFile;
		/// <summary>
		/// Value list recorded by SetIndicesByKeyValue before any lookup, so it is kept even when
		/// the lookup throws.
		/// </summary>
		protected List<string> m_ValuesFromAnswerFile;
		public bool DataDiffExpected { get; set; } = true;
		public bool RequiresRefresh { get; set; }
		public bool CacheOnly { get; set; }
		public DatasourceQuestion Question { get; set; }
		protected List<string> LastCacheKey { get; set; }

		/// <summary>
		/// Pairs a loaded result with the key list it was cached under; both are null until loaded,
		/// and DataLoaded tests only the Value side.
		/// </summary>
		protected KeyValuePair<List<string>, IDataResult> m_Datasets = new KeyValuePair<List<string>, IDataResult>(null, null);
		protected KeyValuePair<List<string>, IDataResult> m_FilteredDatasets = new KeyValuePair<List<string>, IDataResult>(null, null);

		public object ColumnValue(string columnName)
		{
			return ColumnValueInternal(null, columnName, false);
		}

		/// <summary>
		/// A null resolved repeat row falls back to the question's selected row, a data row reads
		/// its own DataIndex, and any other row yields an empty string.
		/// </summary>
		public object ColumnValue(RepeatRow callingRepeatRow, string columnName)
		{
			var resolvedRepeatRow = Question.GetRepeatDefaultRow(callingRepeatRow);
			if (resolvedRepeatRow == null)
				return ColumnValueInternal(null, columnName, false);

			if (resolvedRepeatRow.IsDataRow)
				return ColumnValueInternal(resolvedRepeatRow.DataIndex, columnName, false);
			else
				return string.Empty;
		}

		protected virtual object ColumnValueInternal(int? selectedIndex, string columnName, bool onlySelectedValues)
		{
			// Under 2014 compatibility an inactive question reports [rownumber] as -1 and
			// [rowcount] as 0 instead of real figures.
			var compatLevel20141 = Question.WizardFragment.IsCompatible(CompatibilityLevel.Version2014);
			var isValueSelected = !Question.IsActive;

			if (columnName.EqualsIgnoreCase("[rownumber]"))
			{
				if (compatLevel20141 && isValueSelected)
					return -1;

				if (selectedIndex.HasValue)
					return selectedIndex + 1;

				return Question.SelectedIndex + 1;
			}

			if (columnName.EqualsIgnoreCase("[rowcount]"))
			{
				if (compatLevel20141 && isValueSelected)
					return 0;

				return RowCount(true);
			}

			var data = GetData(onlySelectedValues);
			if (data is SkipDataResult)
				return "[SkipWithoutValue]";

			// An index of -1 means nothing is selected; that case, or an empty result, returns an
			// empty string instead of indexing the data.
			if (((selectedIndex.HasValue && selectedIndex == -1) ||
				 (!selectedIndex.HasValue && Question.SelectedIndex == -1)) || data.Count == 0)
				return "";

			// The column match here is case-sensitive, unlike the ordinal-ignore-case checks for
			// the bracketed names above.
			if (data.Columns.Any(col => col.ColumnName == columnName))
			{
				if (selectedIndex.HasValue)
				{
					return data[selectedIndex.Value][columnName];
				}
				else
				{
					return data[Question.SelectedIndex][columnName];
				}
			}
			else
			{
				// An unknown column is reported as a warning in the wizard session, and the
				// message text itself is returned as the value.
				string errorMessage = "@@DATASOURCE ERROR: Field name not found - \"" + columnName + "\". QID: " + Question.ID.ToString();
				Question.WizardFragment.WizardSession.AddMessage(new Message(errorMessage, MessageLevel.Warning));
				return errorMessage;
			}
		}

		public object ColumnValue(int columnIndex)
		{
			// Reads only selected values at the question's current index; an index of -1 returns
			// an empty string at once.
			return ColumnValueInternal(Question.SelectedIndex, columnIndex, true);
		}

		public object ColumnValue(RepeatRow callingRepeatRow, int columnIndex)
		{
			var resolvedRepeatRow = Question.GetRepeatDefaultRow(callingRepeatRow);
			if (resolvedRepeatRow == null)
				return ColumnValueInternal(Question.SelectedIndex, columnIndex, true);

			// Repeat data rows read from the full data (onlySelectedValues false), because
			// DataIndex refers to a row of the whole set.
			if (resolvedRepeatRow.IsDataRow)
				return ColumnValueInternal(resolvedRepeatRow.DataIndex, columnIndex, false);
			else
				return string.Empty;
		}

		protected virtual object ColumnValueInternal(int selectedIndex, int columnIndex, bool onlySelectedValues)
		{
			if (selectedIndex == -1)
				return "";

			IDataResult data;
			// While a per-row formula is being resolved, the full data is used even if only
			// selected values were asked for.
			var newOnlySelectedValues = onlySelectedValues && !Question.IsResolvingPerRowFormula;

			// Any exception from GetData turns into an empty value here, whereas the name-based
			// overload lets it propagate.
			try
			{
				data = GetData(newOnlySelectedValues);
			}
			catch
			{
				return "";
			}

			if (data is SkipDataResult)
				return "[SkipWithoutValue]";

			// When reading full data, an empty string is returned unless a selection has been made
			// or a per-row formula is resolving.
			if (data.Count == 0 || (!newOnlySelectedValues && !Question.IsSelectionMade && !Question.IsResolvingPerRowFormula))
				return "";

			return data[selectedIndex][columnIndex];
		}

		/// <summary>
		/// For each value in order, the index of the first row whose key column matches is added as
		/// a string; a value with no match adds nothing, and a repeated value adds its index again.
		/// With offline answer-file data, or when anything throws, SelectedIndices is left
		/// untouched.
		/// </summary>
		protected virtual void SetIndicesByKeyValue(List<string> values, string key, bool caseSensitive)
		{
			try
			{
				m_ValuesFromAnswerFile = values;

				List<string> Indices = new List<string>();
				var data = GetData(false);

				if (!Question.UsingOfflineAnswerFileData)
				{
					foreach (var value in values)
					{
						int rowCounter = -1;
						foreach (var row in data)
						{
							rowCounter++;
							if ((caseSensitive && DatasourceAnswer.ConvertValueToString(row[key]) == value) ||
								(!caseSensitive && string.Compare(DatasourceAnswer.ConvertValueToString(row[key]), value, StringComparison.OrdinalIgnoreCase) == 0))
							{
								Indices.Add(rowCounter.ToString());
								break;
							}
						}
					}

					Question.SelectedIndices = Indices;
				}
			}
			catch { }
		}

		/// <summary>
		/// Returns the zero-based index of the first matching row, or -1 when value or key is
		/// empty, nothing matches, or any exception occurs. With an answer given, the answer's
		/// OutputValue for each row is compared instead of row[key]. For example, key values "A",
		/// "B", "C" and a case-insensitive search for "b" return 1.
		/// </summary>
		public virtual int GetIndexByKeyValue(string value, string key, bool caseSensitive, bool determineDefault, Answer answer = null)
		{
			int index = -1;
			try
			{
				// GetData runs before the empty-argument check, so it is still called when the
				// method is about to return -1.
				var data = GetData(false, determineDefault);
				if (string.IsNullOrEmpty(value) || string.IsNullOrEmpty(key))
					return -1;

				foreach (var row in data)
				{
					index++;
					string rowValue = string.Empty;

					if (answer == null)
					{
						rowValue = DatasourceAnswer.ConvertValueToString(row[key]);
					}
					else
					{
						rowValue = DatasourceAnswer.ConvertValueToString(((DatasourceAnswer)answer).OutputValue(row, false));
					}

					if ((caseSensitive && rowValue == value) ||
						(!caseSensitive && string.Compare(rowValue, value, StringComparison.OrdinalIgnoreCase) == 0))
					{
						return index;
					}
				}
			}
			catch { }
			return -1;
		}

		public int GetIndexByValue(string value)
		{
			return GetIndexByKeyValue(value, Question.DatasourceQuestionModel.ValueField, true, true, null);
		}

		public void SetIndexByValue(string value)
		{
			// The value is recorded even when no row matches; in that case SelectedIndex becomes
			// -1.
			m_ValueFromAnswerFile = value;
			Question.SelectedIndex = GetIndexByKeyValue(value, Question.DatasourceQuestionModel.ValueField, true, true, null);
		}

		public void SetIndicesByValue(List<string> values) 
		{
			SetIndicesByKeyValue(values, Question.DatasourceQuestionModel.ValueField, true);
		}

		public abstract void DataReaderClose();
		public abstract void DataReaderOpen();
		public abstract bool DataReaderMoveNext();

		public abstract bool SchemaMatches(string data); 
		public abstract void SetDataFromAnswerFile(string csvData);

		public IDataResult GetData(bool onlySelectedValues)
		{
			return GetData(onlySelectedValues, true);
		}

		public abstract IDataResult GetData(bool onlySelectedValues, bool determineDefault);

		/// <summary>
		/// With onlySelectedValues on a single-selection question the count is 0 or 1, and no
		/// selection returns 0 without calling GetData. Any exception also yields 0.
		/// </summary>
		public int RowCount(bool onlySelectedValues)
		{
			try
			{
				if (onlySelectedValues && Question.QuestionModel.SelectionType == SelectionType.Single && Question.SelectedIndex == -1)
				{
					return 0;
				}

				var result = GetData(onlySelectedValues);

				if (onlySelectedValues && Question.QuestionModel.SelectionType == SelectionType.Single)
				{
					return result.Count > 0 ? 1 : 0;
				}

				return result.Count;
			}
			catch (Exception)
			{
				return 0;
			}
		}

		/// <summary>
		/// Sets both flags; RefreshStaticData below sets only RequiresRefresh and leaves
		/// DataDiffExpected unchanged.
		/// </summary>
		public void ClearCacheAndExpectChange()
		{
			RequiresRefresh = true;
			DataDiffExpected = true;
		}

		public void RefreshStaticData()
		{
			RequiresRefresh = true;
		}

		public void SetIndexByDisplayField(string value)
		{
			// Display-field matching is case-insensitive, whereas value-field matching is
			// case-sensitive.
			Question.SelectedIndex = GetIndexByKeyValue(value, Question.DatasourceQuestionModel.DisplayField, false, true, null);
		}

		public int GetIndexByDisplayField(string value, bool determineDefault)
		{
			if (string.IsNullOrEmpty(Question.DatasourceQuestionModel.AnswerDisplayField))
			{
				return GetIndexByKeyValue(value, Question.DatasourceQuestionModel.DisplayField, false, determineDefault, null);
			}
			else
			{
				// AnswerDisplayField must hold a GUID string; otherwise the Guid constructor
				// throws here, outside GetIndexByKeyValue's catch.
				var answer = Question.FindAnswer(new Guid(Question.DatasourceQuestionModel.AnswerDisplayField));
				return GetIndexByKeyValue(value, Question.DatasourceQuestionModel.AnswerDisplayField, false, determineDefault, answer);
			}
		}

		public abstract bool IsDataReaderOpen();

		public abstract bool HasCache();

		public abstract IDataSource Clone();

		/// <summary>
		/// Recursively returns true when any filter in the tree has an empty or "{NULL}" value on a
		/// key field flagged IsRequiredInFilter, matching names case-insensitively. A null filter
		/// gives false.
		/// </summary>
		protected bool IsRequiredFieldMissing(DataFilter criteria, List<KeyField> keyFields)
		{
			if (criteria != null)
			{
				if (criteria.SubFilters.Count > 0)
				{
					foreach (var subCriteria in criteria.SubFilters)
					{
						if (IsRequiredFieldMissing(subCriteria, keyFields))
							return true;
					}
				}

				if (string.IsNullOrEmpty(criteria.FieldValue) || string.Equals(criteria.FieldValue, "{NULL}", StringComparison.OrdinalIgnoreCase))
				{
					var keyField = keyFields.FirstOrDefault(x => string.Equals(x.Name, criteria.FieldName, StringComparison.OrdinalIgnoreCase));
					if (keyField != null && keyField.IsRequiredInFilter)
						return true;
				}
			}

			return false;
		}

		public bool DataLoaded()
		{
			return (m_Datasets.Value != null);
		}

		/// <summary>
		/// Each pair is rebuilt, but its key list and IDataResult are the same references as in the
		/// source, as is LastCacheKey. Only the answer-file value list is copied into a new list.
		/// Question and CacheOnly are not carried over.
		/// </summary>
		public void CloneInternal(BaseDataSource result)
		{
			result.LastCacheKey = LastCacheKey;

			result.m_Datasets = new KeyValuePair<List<string>, IDataResult>(m_Datasets.Key, m_Datasets.Value);
			result.m_FilteredDatasets = new KeyValuePair<List<string>, IDataResult>(m_FilteredDatasets.Key, m_FilteredDatasets.Value);
			result.RequiresRefresh = RequiresRefresh;
			result.DataDiffExpected = DataDiffExpected;
			result.m_ValueFromAnswerFile = m_ValueFromAnswerFile;
			if (m_ValuesFromAnswerFile != null)
				result.m_ValuesFromAnswerFile = new List<string>(m_ValuesFromAnswerFile);
		}

		/// <summary>
		/// Two null lists are equal, and exactly one null is unequal. Otherwise the lists must
		/// match element by element with ordinal string equality.
		/// </summary>
		protected bool CompareKeys(List<string> left, List<string> right)
		{
			if (left == null || right == null)
				return (left == null && right == null);

			if (left.Count != right.Count)
				return false;

			for (int i = 0; i < left.Count; ++i)
			{
				if (!String.Equals(left[i], right[i]))
					return false;
			}

			return true;
		}

		/// <summary>
		/// Pre-sizes the new key list to the current cached key count, or uses the default capacity
		/// when nothing is cached.
		/// </summary>
		protected List<string> NewCacheList()
		{
			if (m_Datasets.Key == null)
				return new List<string>();
			else
				return new List<string>(m_Datasets.Key.Count);
		}

		protected List<string> NewFilteredCacheList()
		{
			if (m_FilteredDatasets.Key == null)
				return new List<string>();
			else
				return new List<string>(m_FilteredDatasets.Key.Count);
		}
	}
}
