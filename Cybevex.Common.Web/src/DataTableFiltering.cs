/*
 * Filters a DataTable by turning a DataFilter tree into a DataTable.Select expression and copying
 * the matching rows into a clone of the table. ApplyWhereClauseRecursive walks AllOf/AnyOf groups
 * and Comparison leaves. It picks quoting and value normalisation from the column type, or from
 * the value itself when the field is not a column. GetComparisonTypeSignVal supplies each operator
 * and right-hand side, while FixFieldName and EscapeText escape names and literals. Leaves with a
 * null value and groups whose children all yield nothing add no text, and an empty expression
 * returns the input table itself.
 */
using System;
using System.Data;
using System.Linq;
using System.Globalization;
using Cybevex.Model;

namespace Cybevex.Common.Web
{
	[Serializable()]
	internal class DataTableFiltering
	{
		private const string m_WildcardSign = "%";

		/// <summary>
		/// Returns the same instance when there is no filter or no expression; otherwise it returns
		/// a new table with the same schema holding only the matched rows.
		/// </summary>
		public static DataTable Filter(DataTable data, DataFilter criteria)
		{
			if (criteria == null) return data;

			string whereClause = ApplyWhereClauseRecursive(criteria, data);

			if (string.IsNullOrEmpty(whereClause)) return data;

			DataRow[] foundRows = data.Select(whereClause);
			DataTable table = data.Clone();

			// START: Filter the table
			foreach (DataRow row in data.Rows)
			{
				// Walking data.Rows rather than foundRows keeps the result in the table's original
				// row order.
				if (foundRows.Contains(row))
					table.ImportRow(row);
			}
			// END: Filter the table

			return table;
		}

		/// <summary>
		/// Returns an empty string when the node contributes nothing. For date values and for
		/// invalid values on Guid columns, criteria.FieldValue is overwritten in place, so the
		/// caller's DataFilter is changed.
		/// </summary>
		protected static string ApplyWhereClauseRecursive(DataFilter criteria, DataTable fields)
		{
			string retval = "";

			try
			{
				if (criteria.DataFilterType == ClauseType.AllOf || criteria.DataFilterType == ClauseType.AnyOf)
				{
					// Process subClauses
					string subClauses = "";
					foreach (DataFilter filter in criteria.SubFilters)
					{
						string subClause = ApplyWhereClauseRecursive(filter, fields);
						if (!string.IsNullOrEmpty(subClause))
						{
							if (criteria.DataFilterType == ClauseType.AllOf)
							{
								subClauses += subClause + " AND ";
							}
							else
							{
								// " AND " and "  OR " are both five characters long, so one
								// Substring length trims the trailing separator in either case.
								subClauses += subClause + "  OR ";
							}
						}
					}

					// Populate the WHERE Clause
					if (subClauses.Length > 0)
					{
						// Example: children X and Y under AllOf give "X AND Y AND ", which is
						// trimmed and wrapped to "(X AND Y)".
						retval = "(" + subClauses.Substring(0, subClauses.Length - 5) + ")";
					}
				}
				else if (criteria.DataFilterType == ClauseType.Comparison && criteria.FieldValue != null)
				{
					string comparisonClause = null;
					bool fieldNameBeforeComparison = true;

					if (fields.Columns.Contains(criteria.FieldName))
					{
						DataColumn field = fields.Columns[criteria.FieldName];

						// Integer and long columns with a numeric value get an unquoted literal; a
						// non-numeric value drops to the later branches and is compared as quoted
						// text.
						if ((field.DataType == typeof(int) || field.DataType == typeof(long)) && Functions.IsNumeric(criteria.FieldValue))
						{
							comparisonClause = GetComparisonTypeSignVal(criteria, out fieldNameBeforeComparison);
						}
						else if (field.DataType == typeof(DateTime) && Functions.IsDate(criteria.FieldValue))
						{
							// The date is parsed with the current culture and rewritten as
							// yyyy-MM-dd HH:mm:ss before being quoted.
							criteria.FieldValue = DateTime.Parse(criteria.FieldValue, CultureInfo.CurrentCulture).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.CurrentCulture);
							comparisonClause = GetComparisonTypeSignVal(criteria, out fieldNameBeforeComparison, "'");
						}
						else if (field.DataType == typeof(Guid) && !Guid.TryParse(criteria.FieldValue, out _))
						{
							// A Guid column given a value that doesn't parse as a Guid is compared
							// with Guid.Empty; a valid Guid falls through to the later branches
							// and is quoted as text.
							criteria.FieldValue = Guid.Empty.ToString();
							comparisonClause = GetComparisonTypeSignVal(criteria, out fieldNameBeforeComparison, "'");
						}
						else if (criteria.FieldValue.IndexOf(m_WildcardSign) > -1)
						{
							// A value already containing % is used as a LIKE pattern unchanged,
							// whatever CompareType says.
							comparisonClause = " LIKE '" + EscapeText(criteria.FieldValue) + "'";
						}
						else
						{
							comparisonClause = GetComparisonTypeSignVal(criteria, out fieldNameBeforeComparison, "'");
						}
					}
					else
					{
						// When the field is not a column of the table, the form of the value
						// decides between an unquoted number, a reformatted date and quoted text.
						if (Functions.IsNumeric(criteria.FieldValue))
						{
							comparisonClause = GetComparisonTypeSignVal(criteria, out fieldNameBeforeComparison);
						}
						else if (Functions.IsDate(criteria.FieldValue))
						{
							criteria.FieldValue = DateTime.Parse(criteria.FieldValue, CultureInfo.CurrentCulture).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.CurrentCulture);
							comparisonClause = GetComparisonTypeSignVal(criteria, out fieldNameBeforeComparison, "'");
						}
						else if (criteria.FieldValue.IndexOf(m_WildcardSign) > -1)
						{
							comparisonClause = " LIKE '" + EscapeText(criteria.FieldValue) + "'";
						}
						else
						{
							comparisonClause = GetComparisonTypeSignVal(criteria, out fieldNameBeforeComparison, "'");
						}
					}

					if (!string.IsNullOrEmpty(comparisonClause))
					{
						if (fieldNameBeforeComparison)
						{
							retval = "(" + FixFieldName(criteria.FieldName) + comparisonClause + ")";
						}
						else
						{
							// ContainedIn and NotContainedIn put the value first and test it
							// against the field wrapped in %, with no outer parentheses. Example:
							// value abc and field Name give 'abc' like  '%'+[Name]+'%'.
							retval = comparisonClause + " '" + m_WildcardSign + "'+" + FixFieldName(criteria.FieldName) + "+'" + m_WildcardSign + "'";
						}
					}
				}
			}
			catch
			{
				throw;
			}

			return retval;
		}

		private static string FixFieldName(string value)
		{
			// Wraps the name in brackets and escapes backslash and closing bracket with a
			// backslash, as column expressions require; a]b becomes [a\]b].
			return "[" + value.Replace(@"\", @"\\").Replace("]", @"\]") + "]";
		}

		private static string EscapeText(string value)
		{
			// Doubles single quotes, the expression syntax's escape inside string literals; O'Neil
			// becomes O''Neil.
			return value.Replace("'", "''");
		}

		/// <summary>
		/// Returns the operator and right-hand side that follow the field name, and sets
		/// fieldBeforeClause to false only for ContainedIn and NotContainedIn. An empty quoteSign
		/// means the value is numeric, but the LIKE forms always force single quotes.
		/// </summary>
		private static string GetComparisonTypeSignVal(DataFilter multiAnswer, out bool fieldBeforeClause, string quoteSign = "")
		{
			fieldBeforeClause = true;

			switch (multiAnswer.CompareType)
			{
				case ComparisonType.BeginsWith:
					if (string.IsNullOrEmpty(quoteSign))
						quoteSign = "'";

					return " LIKE " + quoteSign + EscapeText(multiAnswer.FieldValue) + m_WildcardSign + quoteSign;
				case ComparisonType.Contains:
					if (string.IsNullOrEmpty(quoteSign))
						quoteSign = "'";

					return " LIKE " + quoteSign + m_WildcardSign + EscapeText(multiAnswer.FieldValue) + m_WildcardSign + quoteSign;
				case ComparisonType.NotContain:
					if (string.IsNullOrEmpty(quoteSign))
						quoteSign = "'";

					return " not LIKE " + quoteSign + m_WildcardSign + EscapeText(multiAnswer.FieldValue) + m_WildcardSign + quoteSign;
				case ComparisonType.EndsWith:
					if (string.IsNullOrEmpty(quoteSign))
						quoteSign = "'";

					return " LIKE " + quoteSign + m_WildcardSign + EscapeText(multiAnswer.FieldValue) + quoteSign;
				case ComparisonType.GreaterThan:
					// For a date value, greater-than means on or after the next midnight, so every
					// time on the given day is excluded; day D gives >= 'D+1 00:00:00'.
					if (!Functions.IsNumeric(multiAnswer.FieldValue) && Functions.IsDate(multiAnswer.FieldValue))
					{
						return " >= " + quoteSign + EscapeText(Convert.ToDateTime(multiAnswer.FieldValue).Date.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss", System.Threading.Thread.CurrentThread.CurrentCulture)) + quoteSign;
					}
					else
					{
						return " > " + quoteSign + EscapeText(multiAnswer.FieldValue) + quoteSign;
					}
				case ComparisonType.GreaterThanOrEquals:
					return " >= " + quoteSign + EscapeText(multiAnswer.FieldValue) + quoteSign;
				case ComparisonType.LessThan:
					return " < " + quoteSign + EscapeText(multiAnswer.FieldValue) + quoteSign;
				case ComparisonType.LessThanOrEquals:
					if (!Functions.IsNumeric(multiAnswer.FieldValue) && Functions.IsDate(multiAnswer.FieldValue))
					{
						// Less-than-or-equal on a date becomes less than the next midnight, so any
						// time on that day still matches.
						return " < " + quoteSign + EscapeText(Convert.ToDateTime(multiAnswer.FieldValue).Date.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss", System.Threading.Thread.CurrentThread.CurrentCulture)) + quoteSign;
					}

					return " <= " + quoteSign + EscapeText(multiAnswer.FieldValue) + quoteSign;
				case ComparisonType.NotEqualTo:
					if (!Functions.IsNumeric(multiAnswer.FieldValue) && Functions.IsDate(multiAnswer.FieldValue))
					{
						// Not-equal on a date excludes the whole day, either before its midnight
						// OR at or after the next one. The second half repeats the field name
						// because the caller writes the name only once, before this text.
						return " < " + quoteSign + EscapeText(Convert.ToDateTime(multiAnswer.FieldValue).Date.ToString("yyyy-MM-dd HH:mm:ss", System.Threading.Thread.CurrentThread.CurrentCulture)) + quoteSign + " OR " + FixFieldName(multiAnswer.FieldName) + " >= " + quoteSign + EscapeText(Convert.ToDateTime(multiAnswer.FieldValue).Date.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss", System.Threading.Thread.CurrentThread.CurrentCulture)) + quoteSign;
					}
					else
					{
						return " <> " + quoteSign + EscapeText(multiAnswer.FieldValue) + quoteSign;
					}
				case ComparisonType.ContainedIn:
					if (string.IsNullOrEmpty(quoteSign))
						quoteSign = "'";

					fieldBeforeClause = false;

					return quoteSign + EscapeText(multiAnswer.FieldValue) + quoteSign + " like ";
				case ComparisonType.NotContainedIn:
					if (string.IsNullOrEmpty(quoteSign))
						quoteSign = "'";

					fieldBeforeClause = false;

					return quoteSign + EscapeText(multiAnswer.FieldValue) + quoteSign + " not like ";
				default:
					if (!Functions.IsNumeric(multiAnswer.FieldValue) && Functions.IsDate(multiAnswer.FieldValue))
					{
						// Equality on a date matches any time within that day as the half-open
						// range from its midnight to the next midnight, again repeating the field
						// name for the second bound.
						return " >= " + quoteSign + EscapeText(Convert.ToDateTime(multiAnswer.FieldValue).Date.ToString("yyyy-MM-dd HH:mm:ss", System.Threading.Thread.CurrentThread.CurrentCulture)) + quoteSign + " AND " + FixFieldName(multiAnswer.FieldName) + " < " + quoteSign + EscapeText(Convert.ToDateTime(multiAnswer.FieldValue).Date.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss", System.Threading.Thread.CurrentThread.CurrentCulture)) + quoteSign;
					}
					else
					{
						return " = " + quoteSign + EscapeText(multiAnswer.FieldValue) + quoteSign;
					}
			}
		}
	}
}
