/*
 * Checks whether a calculation formula is well formed without computing its value. Quoted literals
 * are first moved into an instance-level variable stack and replaced by {sN} tokens. The innermost
 * bracket group is then reduced again and again: to a quoted VALIDATED placeholder when a listed
 * function name precedes it, or after its contents pass a recursive check. The remaining text is
 * reduced operator by operator (powers and mod, then * and /, then + and -), with ExtractNumber
 * checking that each operand is a number or numeric token and each span replaced by 1. Tokens pile
 * up on the stack across calls until ClearStack.
 */
using Cybevex.Common;
using Cybevex.Common.Extensions;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;

namespace Cybevex.CalcEngine.Design
{
    /// <summary>
    /// Each instance owns its own variable stack, so {sN} tokens only mean something to the
    /// instance that issued them.
    /// </summary>
    public class CalcEngine
    {
        /// <summary>
        /// Function names accepted before an opening bracket; order only matters for the substring
        /// scan in ContainsFunction, which stops at the first name found.
        /// </summary>
        static readonly string[] m_FunctionList = new string[]{
            "Round", "RangeIndex", "DateDiff",
            "ErrorMask", "Abs", "IsTrue",
            "Today", "UtcToday", "Now",
            "UtcNow", "DateAdd", "Concat",
            "Format", "IsEqual", "IsNotEqual",
            "IsGreaterThan", "IsGreaterThanOrEqualTo", "IsLessThan",
            "IsLessThanOrEqualTo", "ProperCase", "First",
            "Last", "Substring", "Left",
            "Right", "IIf", "Chr",
            "Sum", "CountNumber", "Count",
            "Average", "Min", "Max",
            "Join", "JoinAnd",
            "Contains", "StringContains", "NotContains",
            "Replace", "StartsWith", "EndsWith",
            "CountIf", "Trim", "Len",
            "Length", "UtcToLocal", "LocalToUtc"        };
        /// <summary>
        /// Case-insensitive lookup over the same names, so round( and ROUND( pass like Round(.
        /// </summary>
        static readonly HashSet<string> m_FunctionHashSet = new HashSet<string>(m_FunctionList, StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// Parse a calculation formula and substitute any quoted strings
        /// variables.
        /// </summary>
        protected string ParseQuotedStrings(string calculateFormula)
        {
            // Each literal is stored through AddVariableString and replaced in place by its token,
            // with doubled quotes inside collapsed to one. Example: Concat("a""b",1) becomes
            // Concat({s0},1) with a"b stored. A formula with no quote comes back unchanged.
            int p = calculateFormula.IndexOf('"');
            if (p > -1)
            {
                bool isOpen = true;
                int startPos = p;

                while (p < calculateFormula.Length)
                {
                    p = calculateFormula.IndexOf('"', p + 1);

                    if (p > -1)
                    {
                        if (isOpen)
                        {
                            // A quote followed by another quote inside a literal is an escaped
                            // quote; stepping past the pair keeps its second half from being read
                            // as the closing quote.
                            if (p < calculateFormula.Length - 1 && calculateFormula[p+1] == '"')
                            {
                                //Skip an escaped double quote
                                p++;
                            }
                            else
                            {
                                isOpen = false;
                                string stringVar = AddVariableString(calculateFormula.Substring(startPos + 1, p - startPos - 1).Replace("\"\"", "\""));
                                calculateFormula = calculateFormula.Remove(startPos, p - startPos + 1);
                                calculateFormula = calculateFormula.Insert(startPos, stringVar);
                                // The formula has changed length, so the scan resumes at the last
                                // character of the inserted token and the next IndexOf starts just
                                // after it.
                                p = startPos + stringVar.Length - 1;
                            }
                        }
                        else
                        {
                            //Start of the next quoted string
                            isOpen = true;
                            startPos = p;
                        }
                    }
                    else
                    {
                        break;
                    }
                }

                // A literal still open at the end makes the formula invalid; IsValidFormula's
                // catch turns the exception into false.
                if (isOpen)
                {
                    throw new Exception("Invalid formula");
                }
            }

            return calculateFormula;
        }

        /// <summary>
        /// Extract the number from a calculation formula starting from a 
        /// specified index.
        /// </summary>
        protected bool ExtractNumber(string formula, int startIndex, bool isLeft, ref int returnPosition, ref decimal result)
        {
            // Reads the operand next to the operator at startIndex, scanning left when isLeft is
            // set, else right. On success returnPosition is the operand's outer edge (its first
            // character when scanning left, its last when scanning right), which callers use to
            // cut out the whole operator span.
            int s = 0;
            int endPos = -1;
            int startPos = -1;
            // Only the current culture's decimal separator counts as part of a number, matching
            // the culture decimal.TryParse uses below.
            char decSep = NumberFormatInfo.CurrentInfo.NumberDecimalSeparator[0];

            if (isLeft)
            {
                s = startIndex - 1;
                char c = '\0';

                while (s >= 0)
                {
                    c = formula[s];

                    // A '}' ends a token: the characters between "{s" and "}" give the stack
                    // index, returnPosition is the '{', and SafeDecimalConvert decides the result
                    // from the stored value.
                    if (c == '}') 
                    {
                        int endVariable = s;

                        s = formula.LastIndexOf('{', s);
                        if (s == -1)
                        {
                            throw new Exception("Expected number");
                        }

                        object value = m_VariableStack[Functions.FastStringToInt(formula, s + 2, endVariable - s - 2)].Value;
                        returnPosition = s;
                        return SafeDecimalConvert(value, out result);
                    }
                    else if (char.IsDigit(c) || c == decSep)
                    {
                        startPos = s;

                        if (endPos == -1)
                        {
                            endPos = s;
                        }

                        s--;
                    }
                    else if (c == ' ')
                    {
                        s--;
                    }
                    else
                    {
                        break;
                    }
                }

                // A sign joins the left operand only when it starts the formula or follows another
                // operator. So in 5+-3*2 the operand left of * is -3, while in 5-3*2 the '-' is
                // binary and the operand is 3.
                if ((c == '+' || c == '-') && (s == 0 || formula[s - 1] == '+' || formula[s - 1] == '-' || formula[s - 1] == '*' || formula[s - 1] == '/'))
                {
                    startPos = s;

                    if (endPos == -1)
                    {
                        endPos = s;
                    }

                    s--;
                }
            }
            else
            {
                // Scanning right, one sign is allowed and only before any digit, so 2*-3 reads -3,
                // while a sign after digits ends the operand.
                bool signFound = false;
                int formulaLength = formula.Length;

                for (s = startIndex + 1; s < formulaLength; s++)
                {
                    char c = formula[s];

                    if (c == '{')
                    {
                        // The token runs to the first '}' after the '{'; returnPosition is that
                        // '}' so the caller's span covers the whole token.
                        int endBracketPos = formula.IndexOf('}', s);
                        if (endBracketPos == -1)
                        {
                            throw new Exception("Expected number");
                        }

                        object value = m_VariableStack[Functions.FastStringToInt(formula, s + 2, endBracketPos - s - 2)].Value;
                        returnPosition = endBracketPos;
                        return SafeDecimalConvert(value, out result);
                    }
                    else if (char.IsDigit(c) || c == decSep)
                    {
                        endPos = s;

                        if (startPos == -1)
                        {
                            startPos = s;
                        }
                    }
                    else if (c == ' ')
                    {
                        continue;
                    }
                    else if ((c == '+' || c == '-') && !signFound && endPos == -1)
                    {
                        endPos = s;

                        if (startPos == -1)
                        {
                            startPos = s;
                        }

                        signFound = true;
                    }
                    else
                    {
                        break;
                    }
                }
            }

            // If no digit or sign was found, startPos is still -1 and Substring throws, which
            // IsValidFormula reports as invalid.
            decimal d;
            if (decimal.TryParse(formula.Substring(startPos, endPos - startPos + 1), out d))
            {
                // After the loop, s sits just past the operand's far side, so s + 1 or s - 1 is
                // its outer edge; spaces skipped on that side fall inside the span.
                returnPosition = isLeft ? s + 1 : s - 1;
                result = d;

                return true;
            }

            return false;
        }

        /// <summary>
        /// A null value counts as 0 and succeeds. A string starting with '{' is taken as an
        /// unresolved token and fails; other strings must parse with NumberStyles.Number in the
        /// current culture. Any other value goes through Convert.ToDecimal, whose exceptions reach
        /// the caller.
        /// </summary>
        private bool SafeDecimalConvert(object value, out decimal result)
        {
            if (value == null)
            {
                result = 0;
            }
            else if (value is String)
            {
                string str = (String)value;
                if (str.Length > 0 && str[0] == '{')
                {
                    result = decimal.MinValue;
                    return false;
                }

                return decimal.TryParse(str, NumberStyles.Number, null, out result);
            }
            else
            {
                result = Convert.ToDecimal(value);
            }

            return true;
        }

        /// <summary>
        /// With exactMatch the whole text must equal a listed name, ignoring case; otherwise a
        /// listed name anywhere in the text is enough, so Leftover matches Left.
        /// </summary>
        public bool ContainsFunction(string formula, bool exactMatch)
        {
            if (exactMatch)
            {
                return m_FunctionHashSet.Contains(formula);
            }
            else
            {
                foreach (string s in m_FunctionList)
                {
                    if (formula.ContainsIgnoreCase(s))
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Determine if the formula passed is a valid formula.
        /// </summary>
        public bool IsValidFormula(string formula, bool initialise = false)
        {
            int bracketIndex;
            decimal leftResult = 0, rightResult = 0;
            int leftPosition = 0, rightPosition = 0;

            try
            {
                //Null and empty string check
                if (string.IsNullOrEmpty(formula)) { return true; }
                //Numerical (or text) only
                if (!Functions.IsNumeric(formula) && new Regex(@"[(*+-/\^]|mod").Matches(formula).Count == 0) { return false; }

                // Literals become tokens first, so brackets and operators inside quotes are not
                // parsed as formula syntax.
                formula = ParseQuotedStrings(formula);

                while (formula.IndexOf('(') > -1)
                {
                    string oldFormula = formula;
                    // Repeated each round because the function and bracket branches insert a
                    // quoted VALIDATED placeholder, which this turns into a token whose stored
                    // text is VALIDATED.
                    formula = ParseQuotedStrings(formula);

                    if (!formula.Contains('('))
                    {
                        //We're down to a variable in brackets (or a quoted literal that has been replaced with a variable)
                        if (formula.StartsWith("{s", StringComparison.Ordinal) && formula.EndsWith('}'))
                        {
                            // A formula that begins with {s and ends with } is read as one token;
                            // its stored text, minus first and last characters, replaces the
                            // formula.
                            formula = m_VariableStack[Functions.FastStringToInt(formula, 2, formula.Length-3)].Value.ToString();
                            formula = formula.Substring(1, formula.Length - 2);
                            formula = formula.Replace("\"\"", "\"");
                        }

                        break;
                    }

                    // The last '(' opens an innermost group, so the text up to the next ')' holds
                    // no brackets; a missing ')' makes Substring throw and the formula invalid.
                    bracketIndex = formula.LastIndexOf('(');

                    string parameterString = formula.Substring(bracketIndex + 1, formula.Substring(bracketIndex + 1).IndexOf(')'));

                    // For a listed function, ValidateFunction swaps the call for the placeholder
                    // and only its arguments are checked. A plain group is checked recursively on
                    // this same instance, sharing the token stack, then replaced. Example: 2*(3+4)
                    // becomes 2*"VALIDATED".
                    if (!ValidateFunction(ref formula, bracketIndex, parameterString))
                    {
                        if (!IsValidFormula(parameterString, false))
                        {
                            return false;
                        }

                        formula = Functions.Left(formula, bracketIndex) + ReplaceFirst(formula, "(" + parameterString + ")", "\"VALIDATED\"", bracketIndex);
                    }
                    else if (!ValidateParameters(parameterString))
                    {
                        return false;
                    }

                    // Stops when a round changed nothing, so a group that cannot be reduced does
                    // not loop forever.
                    if (oldFormula == formula)
                    {
                        break;
                    }
                }

                // Placeholders, whether still quoted or already tokenised, stand for the number 1
                // in the operator checks below.
                string valFormula = formula.Replace("\"VALIDATED\"", "1");
                //Any variables have been substituted in for functions and converted
                for (int i = 0; i < m_VariableStackCount; i++)
                {
                    if (m_VariableStack[i].Value.ToString() == "VALIDATED")
                    {
                        valFormula = valFormula.Replace("{s" + i + "}", "1");
                    }
                }

                // Text still holding '#' or a quote is accepted without the operator checks.
                if (valFormula.Contains('#') || valFormula.Contains('"'))
                    return true;

                //check powers first
                while (valFormula.IndexOf('^') > -1 || valFormula.IndexOf("mod") > -1)
                {
                    string oldFormula = valFormula;

                    if (valFormula.IndexOf('^') > -1)
                    {
                        bracketIndex = valFormula.IndexOf('^');
                        if (!ExtractNumber(valFormula, bracketIndex, false, ref rightPosition, ref rightResult))
                        {
                            return false;
                        }
                    }
                    else
                    {
                        bracketIndex = valFormula.IndexOf("mod");
                        // bracketIndex is the 'm', so passing bracketIndex + 2 starts the
                        // right-hand scan just after 'd'; 7 mod 2 reads 2, then 7, and becomes 1.
                        if (!ExtractNumber(valFormula, bracketIndex + 2, false, ref rightPosition, ref rightResult))
                        {
                            return false;
                        }
                    }

                    if (!ExtractNumber(valFormula, bracketIndex, true, ref leftPosition, ref leftResult))
                    {
                        return false;
                    }

                    valFormula = Functions.Left(valFormula, leftPosition) + ReplaceFirst(valFormula, valFormula.Substring(leftPosition, rightPosition - leftPosition + 1), "1", leftPosition);

                    if (oldFormula == valFormula)
                    {
                        break;
                    }
                }

                //then multiplication and division left to right
                while (valFormula.IndexOf('*') > -1 || valFormula.IndexOf('/') > -1)
                {
                    string oldFormula = valFormula;

                    // Whichever of * and / appears first is reduced next, giving left-to-right
                    // order; the second test covers IndexOf returning -1 when no '/' is left.
                    if ((valFormula.IndexOf('*') > -1 && valFormula.IndexOf('*') < valFormula.IndexOf('/')) || valFormula.IndexOf('/') == -1)
                    {
                        bracketIndex = valFormula.IndexOf('*');
                    }
                    else
                    {
                        bracketIndex = valFormula.IndexOf('/');
                    }

                    if (!ExtractNumber(valFormula, bracketIndex, true, ref leftPosition, ref leftResult))
                    {
                        return false;
                    }

                    if (!ExtractNumber(valFormula, bracketIndex, false, ref rightPosition, ref rightResult))
                    {
                        return false;
                    }

                    if ((valFormula.IndexOf('*') > -1 && valFormula.IndexOf('*') < valFormula.IndexOf('/')) || valFormula.IndexOf('/') == -1)
                    {
                        // Ignore multiplication results
                    }
                    else
                    {
                        // Only a divisor that is itself zero is caught, such as a literal 0 or a
                        // token whose value is null or converts to 0. A divisor reduced from a
                        // group or an earlier operator is already 1.
                        if (rightResult == 0)
                        {
                            return false;
                        }
                        // Ignore divison results
                    }

                    // ReplaceFirst returns text from leftPosition onward, so the prefix is put
                    // back in front to rebuild the whole formula.
                    valFormula = Functions.Left(valFormula, leftPosition) + ReplaceFirst(valFormula, valFormula.Substring(leftPosition, rightPosition - leftPosition + 1), "1", leftPosition);

                    if (oldFormula == valFormula)
                    {
                        break;
                    }
                }

                //and addition/subtraction left to right
                while ((valFormula.IndexOf('+', 1) > -1 || valFormula.IndexOf('-', 1) > -1))
                {
                    string oldFormula = valFormula;

                    if ((valFormula.IndexOf('+', 1) > -1 && valFormula.IndexOf('+', 1) < valFormula.IndexOf('-', 1)) || valFormula.IndexOf('-', 1) == -1)
                    {
                        bracketIndex = valFormula.IndexOf('+', 1);
                    }
                    else
                    {
                        bracketIndex = valFormula.IndexOf('-', 1);
                    }

                    if (!ExtractNumber(valFormula, bracketIndex, true, ref leftPosition, ref leftResult))
                    {
                        return false;
                    }

                    if (!ExtractNumber(valFormula, bracketIndex, false, ref rightPosition, ref rightResult))
                    {
                        return false;
                    }

                    valFormula = Functions.Left(valFormula, leftPosition) + ReplaceFirst(valFormula, valFormula.Substring(leftPosition, rightPosition - leftPosition + 1), "1", leftPosition);

                    if (oldFormula == valFormula)
                    {
                        break;
                    }
                }
            }
            catch { return false; }

            //Assume valid
            return true;
        }

        /// <summary>
        /// Validate the formula is using a valid function at this bracketIndex and if so replace the call with a validated placeholder
        /// </summary>
        /// <param name="formula">Formula to validate</param>
        /// <param name="bracketIndex">Position of the opening bracket</param>
        /// <param name="parameterString">Parameters to the function</param>
        /// <returns>True if valid function</returns>
        protected bool ValidateFunction(ref string formula, int bracketIndex, string parameterString)
        {
            // A bracket with no letters before it is a plain group and gives false; letters that
            // are not a listed name throw, which IsValidFormula reports as invalid.
            bool exactMatch = false;
            int  startBracket = 0;
            string cutLeft = Functions.Left(formula, bracketIndex);

            //Scan backwards from the bracket to find the start of the function name
            for (int i = cutLeft.Length - 1; i >= 0; i--)
            {
                var chr = cutLeft[i];

                if (chr >= 'a' && chr <= 'z')
                    continue;

                if (chr >= 'A' && chr <= 'Z')
                    continue;

                startBracket = i + 1;
                break;
            }

            // Example: in 1+Round(2) the scan stops at '+', the name is Round, and the call
            // through its ')' becomes the placeholder, giving 1+"VALIDATED".
            if (ContainsFunction(cutLeft.Substring(startBracket), true))
            {
                exactMatch = true;

                int functionStart = bracketIndex - cutLeft.Substring(startBracket).Length;
                // The call is taken to end at the first ')' after its bracket, which fits
                // IsValidFormula's call because it passes an innermost group.
                int functionEnd = formula.IndexOf(')', bracketIndex);

                formula = Functions.Left(formula, functionStart) + "\"VALIDATED\"" + formula.Substring(functionEnd + 1);
            }
            else if (!string.IsNullOrEmpty(cutLeft.Substring(startBracket)))
            {
                throw new Exception("Invalid function name");
            }

            return exactMatch;
        }

        /// <summary>
        /// Check each comma-separated function parameter that holds arithmetic operators.
        /// </summary>
        private bool ValidateParameters(string parameterString)
        {
            // Inner groups and literals are already placeholders or tokens by now, so splitting on
            // commas gives the top-level arguments; only those holding an arithmetic operator are
            // checked again, on this same instance.
            foreach (string parameter in parameterString.Split(','))
            {
                if (Regex.IsMatch(parameter, @"[*+\-/\^]") && !IsValidFormula(parameter.Trim(), false))
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Place a string value into the variable stack and return a reference
        /// to it in the formula.
        /// </summary>
        public string AddVariable(object value)
        {
            return AddVariable(value, true);
        }

        /// <summary>
        /// Add a string variable to the variable stack and return a reference
        /// to it in the formula.
        /// </summary>
        public string AddVariableString(string value)
        {
            return AddVariable(value, false);
        }

        /// <summary>
        /// Place a value into the variable stack and return a reference to it
        /// in the formula.
        /// </summary>
        /// <param name="value">Item to add</param>
        /// <param name="isConvertible">Whether the item should be convertible
        /// to numerics. Set this to false when adding quoted strings</param>
        private string AddVariable(object value, bool isConvertible)
        {
            // The array starts with 5 slots and grows by 5 when full, so the count, not the array
            // length, marks the entries in use.
            if (m_VariableStack == null)
            {
                m_VariableStack = new StackValue[5];
            }
            else if (m_VariableStack.Length == m_VariableStackCount)
            {
                Array.Resize(ref m_VariableStack, m_VariableStackCount + 5);
            }

            m_VariableStack[m_VariableStackCount] = new StackValue {IsConvertible = isConvertible, Value = value };
            m_VariableStackCount++;
            // The token holds the zero-based index of the new entry, and every branch gives the
            // same form; the seventh value added yields {s6}.
            switch (m_VariableStackCount)
            {
                case 1:
                    return "{s0}";
                case 2:
                    return "{s1}";
                case 3:
                    return "{s2}";
                case 4:
                    return "{s3}";
                case 5:
                    return "{s4}";
                case 6:
                    return "{s5}";
                default:
                    return "{s" + (m_VariableStackCount - 1) + "}";
            }
        }

        /// <summary>
        /// Replace the first occurrence of a string in a string
        /// </summary>
        protected string ReplaceFirst(string text, string search, string replace, int startIndex)
        {
            // The result starts at startIndex, not at 0, so callers put the first startIndex
            // characters back themselves.
            int pos = text.IndexOf(search, startIndex);
            if (pos < 0)
            {
                return text;
            }
            return text.Substring(startIndex, pos - startIndex) + replace + text.Substring(pos + search.Length);
        }

        /// <summary>
        /// Clear the variable stack
        /// </summary>
        protected void ClearStack()
        {
            // Tokens issued so far lose their meaning; the next AddVariable allocates a fresh
            // array and numbering restarts at {s0}.
            m_VariableStack = null;
            m_VariableStackCount = 0;
        }

        /// <summary>
        /// Protected, so derived classes can read token values; the index in each {sN} token points
        /// into this array.
        /// </summary>
        protected StackValue[] m_VariableStack; // Value stack
        /// <summary>
        /// Number of slots in use, which is also the index the next token gets.
        /// </summary>
        private int m_VariableStackCount;
    }
}
