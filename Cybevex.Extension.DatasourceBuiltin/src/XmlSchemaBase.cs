/*
 * Builds the XML-specific pieces of a datasource connector. Schema parsing and display names go to
 * XsdParsing. PrepareData strips default namespace declarations from raw data. ApplyCriteria turns
 * a DataFilter tree into an XPath predicate through ApplyWhereClauseRecursive, FixFieldName and
 * EscapeText. ListToTable builds DataTables from a field list that SetColumnValue then fills by
 * column type, and no fields are declared, so calls need no set order.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using Talrarix.XmlHandling;
using Cybevex.Controller;
using Cybevex.Extension.Datasource;
using Cybevex.Model;
using Cybevex.QAWizard;
using Microsoft.Extensions.Configuration;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Newtonsoft.Json;
using Newtonsoft.Json.Schema;
using static Talrarix.XmlHandling.XsdParsing;
namespace Cybevex.Extension.DatasourceBuiltin
{
    public abstract class XmlSchemaBase : DatasourceConnector
    {
        protected void ParseElement(XmlSchemaSet schema, XmlSchemaElement elm, string targetNamespace, List<XmlField> availableFields, List<string> multiValueFields, string currentPath, Dictionary<string, string> namespaces, List<string> optionalFields, bool isXmlDocumentGeneration, bool attributeNamespaces)
        {
            Talrarix.XmlHandling.XsdParsing.ParseElement(schema, elm, targetNamespace, availableFields, multiValueFields, currentPath, namespaces, optionalFields, isXmlDocumentGeneration, attributeNamespaces);
        }

        protected string GetNodeDisplayName(XmlQualifiedName name, Dictionary<string, string> namespaces)
        {
            return Talrarix.XmlHandling.XsdParsing.GetNodeDisplayName(name, namespaces);
        }

        protected string GetNodeDisplayName(string namespaceUri, string name, Dictionary<string, string> namespaces)
        {
            return Talrarix.XmlHandling.XsdParsing.GetNodeDisplayName(namespaceUri, name, namespaces);
        }

        /// <summary>
        /// Removes default namespace declarations (xmlns="...", not prefixed ones) unless the
        /// connection string has a defaultPrefix key; without a default namespace, unprefixed names
        /// in an XPath 1.0 query match the elements.
        /// </summary>
        protected string PrepareData(string connectionString, string data)
        {
            var addDefaultXmlns = true;
            // The cheap string checks decide whether the connection string is parsed at all; the
            // builder then confirms defaultPrefix is a real key, matched without regard to case,
            // and throws on a malformed string.
            if (connectionString.IndexOf("defaultPrefix=", StringComparison.OrdinalIgnoreCase) > -1 && !connectionString.Contains("xmlns:xsd="))
            {
                var builder = new System.Data.Common.DbConnectionStringBuilder();
                builder.ConnectionString = connectionString;
                if (builder.ContainsKey("defaultPrefix"))
                {
                    addDefaultXmlns = false;
                }
            }

            if (addDefaultXmlns)
            {
                // The lookbehind skips a declaration preceded by another xmlns= on the same line,
                // since . does not cross line breaks: in <a xmlns="u"><b xmlns="v"/></a> on one
                // line only xmlns="u" is removed.
                return Regex.Replace(data, @"(?<!xmlns\s*=.*)(xmlns\s*=\s*[""][^""]*[""])", "");
            }
            else
            {
                return data;
            }
        }

        /// <summary>
        /// For example, root\item with a filter on name gives root/item[name = "x"]; a null filter,
        /// or one producing no clause, leaves just the converted query.
        /// </summary>
        public string ApplyCriteria(string query, DataFilter criteria, bool isBracketed)
        {
            string strClause = "";
            string strfinalQuery = null;

            strfinalQuery = query.Replace("\\", "/");

            try
            {
                if (criteria != null)
                {
                    strClause = ApplyWhereClauseRecursive(criteria, isBracketed);

                    if (string.IsNullOrEmpty(strClause) == false)
                        strClause = "[" + strClause + "]";
                }
            }
            catch
            {
                throw;
            }

            return strfinalQuery + strClause;
        }

        /// <summary>
        /// Anything yielding an empty string, including other filter types and null values, drops
        /// out of the enclosing group.
        /// </summary>
        private string ApplyWhereClauseRecursive(DataFilter criteria, bool isBracketed)
        {
            string strClause = "";
            string strTemp = null;

            try
            {
                if (criteria.DataFilterType == ClauseType.AllOf || criteria.DataFilterType == ClauseType.AnyOf)
                {
                    string strSubClause = "";
                    string strWhereClause = null;

                    foreach (DataFilter multiAnswer in criteria.SubFilters)
                    {
                        strWhereClause = ApplyWhereClauseRecursive(multiAnswer, isBracketed);

                        if (string.IsNullOrEmpty(strWhereClause) == false)
                        {
                            if (criteria.DataFilterType == ClauseType.AllOf)
                            {
                                strSubClause = strSubClause + strWhereClause + " and ";
                            }
                            else
                            {
                                strSubClause = strSubClause + strWhereClause + "  or ";
                            }
                        }
                    }

                    // Both separators are five characters long, so cutting five removes the
                    // trailing one: AnyOf children a = "1" and b = "2" give (a = "1"  or b = "2").
                    // A group whose children are all empty yields an empty string.
                    if (strSubClause.Length > 0)
                        strClause = "(" + strSubClause.Substring(0, strSubClause.Length - 5) + ")";
                }
                else if (criteria.DataFilterType == ClauseType.Comparison)
                {
                    strTemp = criteria.FieldName;
                    // In bracketed mode only names written as [name] are used; any other field
                    // returns an empty clause and is left out of its group.
                    if (isBracketed)
                    {
                        if (string.IsNullOrEmpty(strTemp) || !strTemp.StartsWith("["))
                        {
                            return "";
                        }
                        strTemp = strTemp.Trim('[', ']');
                    }

                    if (criteria.FieldValue != null)
                    {
                        // Order of checks matters: a '%' anywhere in the value turns every type
                        // except NotContain into contains(), so BeginsWith with "ab%" tests
                        // contains(field, "ab").
                        if (criteria.CompareType == ComparisonType.NotContain)
                        {
                            strClause = "not(contains(" + FixFieldName(strTemp) + ", " + EscapeText(criteria.FieldValue.TrimEnd('%')) + "))";
                        }
                        else if (criteria.FieldValue.ToString().IndexOf('%') > -1 || criteria.CompareType == ComparisonType.Contains)
                        {
                            strClause = "contains(" + FixFieldName(strTemp) + ", " + EscapeText(criteria.FieldValue.TrimEnd('%')) + ")";
                        }
                        else if (criteria.CompareType == ComparisonType.BeginsWith)
                        {
                            strClause = "starts-with(" + FixFieldName(strTemp) + ", " + EscapeText(criteria.FieldValue) + ")";
                        }
                        else if (criteria.CompareType == ComparisonType.EndsWith)
                        {
                            // XPath 1.0 has no ends-with, so the field's tail, as long as the
                            // value, is compared with the value.
                            strClause = "substring(" + FixFieldName(strTemp) + ", string-length(" + FixFieldName(strTemp) + ") - string-length(" + EscapeText(criteria.FieldValue) + ") + 1) = " + EscapeText(criteria.FieldValue);
                        }
                        else if (criteria.CompareType == ComparisonType.NotContainedIn)
                        {
                            // True when the field is absent or its text is not a substring of the
                            // given value; ContainedIn below requires the field to exist and occur
                            // inside the value.
                            strClause = "not (" + FixFieldName(strTemp) + ") or not(contains(" + EscapeText(criteria.FieldValue.TrimEnd('%')) + ", " + FixFieldName(strTemp) + "))";
                        }
                        else if (criteria.CompareType == ComparisonType.ContainedIn)
                        {
                            strClause = "(" + FixFieldName(strTemp) + ") and contains(" + EscapeText(criteria.FieldValue.TrimEnd('%')) + ", " + FixFieldName(strTemp) + ")";
                        }
                        else
                        {
                            strClause = FixFieldName(strTemp) + GetComparisonTypeSignVal(ref criteria);
                        }
                    }
                }
            }
            catch
            {
                throw;
            }

            return strClause;
        }

        protected string FixFieldName(string value)
        {
            string xpath = null;
            string placeholder = "$#~";

            xpath = value.Replace("..", placeholder).Replace("\\", "/");

            if (xpath.StartsWith("."))
            {
                xpath = xpath.Replace(".", "@");
            }
            else if (xpath.IndexOf('.') > -1)
            {
                // Only the text after the last colon is converted and the prefix is put back:
                // a:b:c.d gives a:b:c/@d.
                if (xpath.Contains(":"))
                {
                    string fieldName;
                    xpath = GetFieldName(xpath, out fieldName);
                    xpath = xpath.Replace(".", "/@");
                    xpath = fieldName + ":" + xpath;
                }
                else
                {
                    xpath = xpath.Replace(".", "/@");
                }

            }

            return xpath.Replace(placeholder, "..");
        }

        /// <summary>
        /// Returns the part after the last colon and puts everything before it in keyField,
        /// rejoined through recursion: a:b:c.d returns c.d with keyField a:b. Without a colon it
        /// returns an empty string.
        /// </summary>
        private static string GetFieldName(string xpath, out string keyField)
        {
            keyField = xpath;
            string fieldName;
            if (keyField.IndexOf(':') > -1)
            {
                fieldName = keyField.Substring(keyField.IndexOf(':') + 1);
                keyField = keyField.Substring(0, keyField.IndexOf(':'));
                xpath = keyField;

                if (fieldName.Contains(":"))
                {
                    fieldName = GetFieldName(fieldName, out keyField);
                }
                if (xpath != keyField)
                {
                    keyField = xpath + ":" + keyField;
                }
            }
            else
            {
                fieldName = "";
            }

            return fieldName;
        }

        private string GetComparisonTypeSignVal(ref DataFilter multiAnswer)
        {
            switch (multiAnswer.CompareType)
            {
                case ComparisonType.GreaterThan:
                    return " > " + EscapeText(multiAnswer.FieldValue);
                case ComparisonType.GreaterThanOrEquals:
                    return " >= " + EscapeText(multiAnswer.FieldValue);
                case ComparisonType.LessThan:
                    return " < " + EscapeText(multiAnswer.FieldValue);
                case ComparisonType.LessThanOrEquals:
                    return " <= " + EscapeText(multiAnswer.FieldValue);
                case ComparisonType.NotEqualTo:
                    return " != " + EscapeText(multiAnswer.FieldValue);
                default:
                    return " = " + EscapeText(multiAnswer.FieldValue);
            }
        }

        /// <summary>
        /// XPath 1.0 literals have no escape character, so the value is wrapped in whichever quote
        /// it lacks. Holding both, it is split on apostrophes and rebuilt: a'b"c gives
        /// concat('','a',"'",'b"c').
        /// </summary>
        private string EscapeText(string value)
        {
            if (!value.Contains("\""))
            {
                return "\"" + value + "\"";
            }
            else if (!value.Contains("'"))
            {
                return "'" + value + "'";
            }
            else
            {
                var fragments = value.Split('\'');
                var str = "";
                str += "concat(''";
                for(int i = 0; i <= fragments.Length - 1; i++)
                {
                    str += ",'" + fragments[i] + "'";
                    if (i < (fragments.Length - 1))
                    {
                        str += ",\"'\"";
                    }
                }
                str += ")";

                return str;
            }
        }

        /// <summary>
        /// The root table comes first in the result, then one table per nested repeated field.
        /// Fields must arrive with each child right after its parent, because a stack of enclosing
        /// tables and the current table's name track the nesting.
        /// </summary>
        protected List<DataTable> ListToTable(List<XmlField> fields, Boolean nestRepeats, Boolean hierarchical)
        {
            var defaultTable = new DataTable();
            var currentTableHierarchy = new Stack<DataTable>();
            var tables = new List<DataTable>();
            string currentPath = "";

            tables.Add(defaultTable);

            foreach (var field in fields)
            {
                // For a (repeated), a\b, c: a opens table a, a\b goes into it, and c pops back to
                // the root, whose empty name ends the loop.
                while (currentPath.Length > 0 && !field.Name.StartsWith(currentPath + "\\") && !field.Name.StartsWith(currentPath + "."))
                {
                    // end of level
                    defaultTable = currentTableHierarchy.Pop();
                    currentPath = defaultTable.TableName;
                }
                // A duplicate column name throws DuplicateNameException, which is swallowed so the
                // first column of that name stays.
                try {

                    if (field.IsRepeated & hierarchical & field.Name != "text()")
                    {
                        defaultTable.Columns.Add(new DataColumn(field.Name, typeof(DataTable)));

                        if (nestRepeats)
                        {
                            currentTableHierarchy.Push(defaultTable);
                            defaultTable = new DataTable(field.Name);
                            currentPath = defaultTable.TableName;
                            tables.Add(defaultTable);
                        }

                        // Holds the repeated element's own value, in the new table when nesting,
                        // otherwise beside the DataTable column.
                        defaultTable.Columns.Add(new DataColumn(field.Name + "\\text()", field.GetFieldType()));
                    }
                    else
                    {
                        defaultTable.Columns.Add(new DataColumn(field.Name, field.GetFieldType()));
                    }
                }
                catch (DuplicateNameException) //continue
                {
                }
            }

            return tables;
        }

        /// <summary>
        /// String columns take the value as given, even null or empty; others get DBNull for null
        /// or empty, and non-decimal types receive the string for the DataRow to convert.
        /// </summary>
        protected void SetColumnValue(DataRow currentRow, string columnName, string value)
        {

            if (currentRow.Table.Columns[columnName].DataType == typeof(string))
            {
                currentRow[columnName] = value;
            }
            else if (string.IsNullOrEmpty(value))
            {
                currentRow[columnName] = System.DBNull.Value;
            }
            else if (currentRow.Table.Columns[columnName].DataType == typeof(decimal))
            {
                // XmlConvert.ToDecimal rejects exponent notation, so such values go through
                // double: 1.5E3 becomes 1500.
                if (value.IndexOf("E", StringComparison.OrdinalIgnoreCase) > -1)
                {
                    currentRow[columnName] = Convert.ToDecimal(XmlConvert.ToDouble(value));
                }
                else
                {
                    currentRow[columnName] = XmlConvert.ToDecimal(value);
                }
            }
            else
                currentRow[columnName] = value;
        }
    }

}
