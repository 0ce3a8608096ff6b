/*
 * Evaluates formula text by rewriting the string until one value remains. Evaluate takes the
 * innermost bracket group first, running it through CheckFunction when letters before it name a
 * function and otherwise evaluating it recursively, and splices each result back into the text; it
 * then reduces ^ and mod, then * and /, then + and -, and returns a decimal, date, stack value or
 * string. PrepareParams turns a group's comma-separated text into typed arguments for the fn
 * methods. Errors become {eN} tokens in a table that every recursive call shares, so nested calls
 * pass initialize as false, and CalcError holds the message afterwards.
 */
using System;
using System.Collections.Generic;
using Cybevex.QAWizard;
using Cybevex.CalcEngine.Design;
using Cybevex.Common;
using System.Text;
using System.Text.RegularExpressions;
using Cybevex.Common.Extensions;
using System.Globalization;
using System.Security;
using System.Linq;

namespace Cybevex.CalcEngine
{
    /// <summary>
    /// Calculation engine for evaluating formulas
    /// </summary>
    internal class CalcEngine : Design.CalcEngine
    {
        /// <summary>
        /// Shared compiled pattern used only by the pre-check in Evaluate; one match anywhere in
        /// the text, an opening bracket, a character from the bracketed class or the letters mod,
        /// is enough for the text to be treated as a possible formula.
        /// </summary>
        private static Regex m_TestOperators = new Regex(@"[(*+-/\^]|mod", RegexOptions.Compiled);
        /// <summary>
        /// The separator arrays are static so every Split call reuses the same array; commas
        /// separate function arguments, and pipes separate the items of a flattened list value in
        /// the list functions.
        /// </summary>
        private static char[] m_CommaArray = new char[] { ',' };
        private static char[] m_PipeArray = new char[] { '|' };

        /// <summary>
        /// Message of the most recent failure, read through CalcError. Evaluate clears it only when
        /// called with initialize set, and PrepareParams saves, clears and restores it around the
        /// evaluation of each argument list.
        /// </summary>
        private string m_CalcError;
        /// <summary>
        /// Maps each {eN} error token spliced into the formula to its message. It is created on the
        /// first error and set back to null by a top-level Evaluate; any entry still present after
        /// the bracket pass makes Evaluate fail with that message.
        /// </summary>
        private Dictionary<string, string> m_ErrorTable;
        /// <summary>
        /// Error message set by the fn methods. CheckFunction clears it before each dispatch and,
        /// when it is non-empty afterwards, splices a new error token into the formula instead of
        /// the function's result.
        /// </summary>
        private string m_FunctionError;
        /// <summary>
        /// Number used for the next error token. Only a top-level Evaluate resets it, so keys stay
        /// distinct for the whole evaluation even after fnErrorMask removes entries from the table.
        /// </summary>
        private int m_ErrorTableCount;

        /// <summary>
        /// Backing field for LocalTimezone; it stays null until a value is assigned or the property
        /// is first read.
        /// </summary>
        private TimeZoneInfo m_LocalTimezone;

        /// <summary>
        /// Token that stands for a missing value in arguments. Most fn methods treat it as an empty
        /// string, a zero result or an item to skip, and DateAdd, UtcToLocal and LocalToUtc report
        /// it as an error.
        /// </summary>
        private const string m_NullReference = "{NULL}";

        /// <summary>
        /// Time zone used by today, now, utctolocal, localtoutc and the fallback date of dateadd.
        /// Reading it while unset, or after null was assigned, stores and returns the machine's
        /// local zone, so the getter never returns null.
        /// </summary>
        public TimeZoneInfo LocalTimezone
        {
            get
            {
                if (m_LocalTimezone == null)
                {
                    m_LocalTimezone = TimeZoneInfo.Local;
                }

                return m_LocalTimezone;
            }
            set
            {
                m_LocalTimezone = value;
            }
        }

        /// <summary>
        /// Evaluate calculated value
        /// </summary>
        /// <param name="calculateFormula">Formula to evaluate</param>
        /// <param name="initialize">Whether to initialize the calculation engine</param>
        /// <returns>Result of calculation</returns>
        public object Evaluate(string calculateFormula, bool initialize = true)
        {
            // Working state for the reduction loops: startNumber and endNumber hold the inclusive
            // character range of the operand pair around operatorIndex, and startValue and
            // endValue hold the parsed operands, all filled through the ref arguments of
            // ExtractNumber.
            decimal resultValue = 0;
            object result = null;
            int startNumber = 0;
            int operatorIndex = 0;
            decimal startValue = 0;
            decimal endValue = 0;
            int endNumber = 0;
            // Snapshot of the formula taken at the top of each loop pass; a pass that leaves the
            // text unchanged ends its loop instead of repeating the same step forever.
            string lastFormula = "";

            try
            {
                // Only a top-level call resets the shared error state. Recursive calls from the
                // bracket loop and from PrepareParams pass false, so error tokens such as {e0}
                // already in the text still resolve against the same table and counter.
                if (initialize)
                {
                    m_ErrorTable = null;
                    m_ErrorTableCount = 0;
                    m_CalcError = "";
                }
                if (string.IsNullOrEmpty(calculateFormula))
                {
                    // Empty input gives an empty string rather than zero; when initialize is set
                    // the error state was just cleared, so CalcError then reads empty.
                    return "";
                }

                // Cheap rejection of text with no operator and no bracket. Only an exact number
                // or a single stack token passes without one.
                if (!Functions.IsNumeric(calculateFormula) && !m_TestOperators.IsMatch(calculateFormula)
                    && !(calculateFormula.StartsWith("{s", StringComparison.Ordinal) && calculateFormula.EndsWith('}')))
                {
                    // The rejection returns a boxed int zero with the invalid-formula message, the
                    // same result shape as FailedEvaluateResult, before any quoted-string or
                    // bracket parsing happens.
                    m_CalcError = "Invalid formula";
                    return 0;
                }

                // ParseQuotedStrings runs here and again at the start of every bracket pass, so
                // each pass works on the text it returns; if that leaves no opening bracket, the
                // loop ends at once.
                calculateFormula = ParseQuotedStrings(calculateFormula);

                // Cycle through brackets (functions have been checked)
                while (calculateFormula.IndexOf('(') > -1)
                {
                    lastFormula = calculateFormula;
                    calculateFormula = ParseQuotedStrings(calculateFormula);
                    if (!calculateFormula.Contains('('))
                    {
                        break;
                    }
                    // The last opening bracket has no other opening bracket after it, so the first
                    // closing bracket after it closes the innermost group. For sum(1,abs(-2)) the
                    // abs group is handled first and sum later sees its result. A missing closing
                    // bracket gives IndexOf -1, a negative length and a Substring exception, which
                    // the catch turns into the invalid-formula result.
                    startNumber = calculateFormula.LastIndexOf('(');
                    string parameterString = calculateFormula.Substring(startNumber + 1,
                                        calculateFormula.IndexOf(')', startNumber + 1) - (startNumber + 1));

                    // CheckFunction rewrites the formula itself when the letters before the
                    // bracket name a known function, and throws for an unknown name; only a
                    // bracket with no letters before it falls through to recursive evaluation
                    // here.
                    if (!CheckFunction(ref calculateFormula, startNumber, parameterString))
                    {
                        // The group's text is evaluated on its own with the shared error state;
                        // the text before the bracket is kept and ReplaceFirst, starting at the
                        // bracket, swaps the bracketed text for the string form of that value. For
                        // (2+3)*4 the later passes see the value of 2+3 followed by *4.
                        result = Evaluate(parameterString, false);
                        calculateFormula = Functions.Left(calculateFormula, startNumber)
                                            + ReplaceFirst(calculateFormula,
                                                            "(" + parameterString + ")",
                                                            result.ToString(),
                                                            startNumber);
                    }

                    if (lastFormula == calculateFormula)
                    {
                        // Recursion 
                        break;
                    }
                }


                // Check for any errors then return if there is one found
                if (m_ErrorTable != null && m_ErrorTable.Count > 0)
                {
                    // Errors registered during the bracket pass, for example by abs given a
                    // non-numeric argument, stop evaluation here with an empty string rather than
                    // zero. Only one message is reported, that of the first entry the dictionary
                    // enumerates; entries removed by fnErrorMask no longer count.
                    foreach (KeyValuePair<string, string> error in m_ErrorTable)
                    {
                        m_CalcError = error.Value;
                        break;
                    }
                    return "";
                }

                // Do any calculations
                if (!calculateFormula.Contains('#') && !calculateFormula.Contains('"'))
                {
                    // Arithmetic is skipped entirely when the text still holds a # date marker or
                    // a double quote, so such text goes straight to the stack-token and type
                    // checks below. Inside, the ^ and mod loop runs to completion before any * or
                    // /.
                    while (calculateFormula.IndexOf('^') > -1 || calculateFormula.IndexOf("mod", StringComparison.Ordinal) > -1)
                    {
                        lastFormula = calculateFormula;
                        // On each pass a ^ is chosen over a mod whatever their positions, so every
                        // ^ in the text is reduced before the first mod.
                        if (calculateFormula.IndexOf('^') > -1)
                        {
                            operatorIndex = calculateFormula.IndexOf('^');
                            // For ^ the right operand is read by scanning forward from the caret;
                            // ExtractNumber reports failure by returning false, which ends the
                            // call with the invalid-formula result.
                            if (!ExtractNumber(calculateFormula, operatorIndex, false, ref endNumber, ref endValue))
                            {
                                return FailedEvaluateResult();
                            }
                        }
                        else
                        {
                            operatorIndex = calculateFormula.IndexOf("mod", StringComparison.Ordinal);
                            // For mod the forward scan starts at operatorIndex + 2, the final d of
                            // the keyword, so the operand after mod is read rather than the
                            // keyword's own letters; the backward scan for the left operand still
                            // starts at the m.
                            if (!ExtractNumber(calculateFormula, operatorIndex + 2, false, ref endNumber, ref endValue))
                            {
                                return FailedEvaluateResult();
                            }
                        }
                        // Work backwards for the first value
                        if (!ExtractNumber(calculateFormula, operatorIndex, true, ref startNumber, ref startValue))
                        {
                            return FailedEvaluateResult();
                        }

                        if (calculateFormula.IndexOf('^') > -1)
                        {
                            // Pow works in double, so decimal operands lose precision, and the
                            // cast back throws when the result is too large for decimal or is not
                            // a number; that exception ends in the invalid-formula result. For 2^3
                            // Pow gives 8.
                            resultValue = (decimal)Math.Pow((double)startValue, (double)endValue);
                        } else
                        {
                            // The decimal remainder takes the sign of the left operand, so 7 mod 3
                            // gives 1. A zero right operand throws, which the catch reports as an
                            // invalid formula rather than with the divide-by-zero message used for
                            // /.
                            resultValue = startValue % endValue;
                        }


                        // The operand pair and its operator, from startNumber through endNumber
                        // inclusive, are replaced with the value AddVariable returns for the
                        // result, so the next pass sees one operand where three parts stood.
                        calculateFormula = Functions.Left(calculateFormula, startNumber)
                                            + ReplaceFirst(calculateFormula, calculateFormula.Substring(startNumber, endNumber - startNumber + 1), AddVariable(resultValue), startNumber);

                        if (lastFormula == calculateFormula)
                        {
                            // Recursion 
                            break;
                        }
                    }

                    // IndexOf not negative so multiply or divide
                    int multiply;
                    int divide;
                    // The non-short-circuit | makes both IndexOf calls run on every pass; with ||
                    // the divide index would keep a stale value whenever a * was present, and the
                    // operator choice below would use it.
                    while ((multiply = calculateFormula.IndexOf('*')) > -1 | (divide = calculateFormula.IndexOf('/')) > -1)
                    {
                        lastFormula = calculateFormula;
                        // Whichever of * and / appears first is applied, which gives left-to-right
                        // order: in 8/4*2 the divide at index 1 precedes the multiply at index 3,
                        // so 8/4 is reduced first and the result is 4, not 1.
                        if ((multiply > -1 && multiply < divide) || divide == -1)
                        {
                            operatorIndex = multiply;
                        }
                        else
                        {
                            operatorIndex = divide;
                        }

                        // Work backwards for the first value
                        if (!ExtractNumber(calculateFormula, operatorIndex, true, ref startNumber, ref startValue))
                        {
                            return FailedEvaluateResult();
                        }

                        // Work forwards from the mathmatical operator
                        if (!ExtractNumber(calculateFormula, operatorIndex, false, ref endNumber, ref endValue))
                        {
                            return FailedEvaluateResult();
                        }

                        // The same test as above is repeated because multiply and divide have not
                        // changed since the operator was chosen, so the branch always matches the
                        // operator whose operands were read.
                        if ((multiply > -1 && multiply < divide) || divide == -1)
                        {
                            resultValue = startValue * endValue;
                        }
                        else
                        {
                            // Division by zero is the only arithmetic failure with its own
                            // message; it returns zero at once, and the partly reduced text is
                            // discarded.
                            if (endValue == 0)
                            {
                                m_CalcError = "Divide by zero";
                                return 0;
                            }
                            resultValue = startValue / endValue;
                        }

                        calculateFormula = Functions.Left(calculateFormula, startNumber)
                                            + ReplaceFirst(calculateFormula, calculateFormula.Substring(startNumber, endNumber - startNumber + 1), AddVariable(resultValue), startNumber);
                        if (lastFormula == calculateFormula)
                        {
                            // Recursion 
                            break;
                        }
                    }

                    // IndexOf not negative so plus or minus
                    int add;
                    int subtract;
                    // Searching from index 1 ignores a sign at the very start, so -2 stays one
                    // number instead of a subtraction with no left operand, and | again keeps both
                    // indexes current. The empty check runs first because IndexOf with start index
                    // 1 throws on an empty string.
                    while (!string.IsNullOrEmpty(calculateFormula) && (add = calculateFormula.IndexOf('+', 1)) > -1 | (subtract = calculateFormula.IndexOf('-', 1)) > -1)
                    {
                        lastFormula = calculateFormula;
                        // As with * and /, the earlier of + and - wins, so 10-4+1 reduces 10-4
                        // first and ends at 7 rather than 5.
                        if ((add > -1 && add < subtract) || subtract == -1)
                        {
                            operatorIndex = add;
                        }
                        else
                        {
                            operatorIndex = subtract;
                        }

                        // Work backwards for the first value
                        if (!ExtractNumber(calculateFormula, operatorIndex, true, ref startNumber, ref startValue))
                        {
                            return FailedEvaluateResult();
                        }

                        // Work forwards from the mathmatical operator
                        if (!ExtractNumber(calculateFormula, operatorIndex, false, ref endNumber, ref endValue))
                        {
                            return FailedEvaluateResult();
                        }

                        if ((add > -1 && add < subtract) || subtract == -1)
                        {
                            resultValue = startValue + endValue;
                        }
                        else
                        {
                            resultValue = startValue - endValue;
                        }

                        calculateFormula = Functions.Left(calculateFormula, startNumber)
                                            + ReplaceFirst(calculateFormula, calculateFormula.Substring(startNumber, endNumber - startNumber + 1), AddVariable(resultValue), startNumber);

                        if (lastFormula == calculateFormula)
                        {
                            // Recursion 
                            break;
                        }
                    }
                }

                // Even if there aren't any calculations checked for stackindex e.g. when + or - exist for dates.
                if ((calculateFormula.StartsWith("{s", StringComparison.Ordinal)) && calculateFormula.EndsWith('}'))
                {
                    // A formula that is exactly one {s...} token, whether left by the reductions
                    // or passed in directly, is resolved through the variable stack before the
                    // final type decision.
                    StackValue returnValue = GetStackValue(calculateFormula);
                    // A convertible string value is not returned directly; it replaces the formula
                    // text, so the numeric, date and text checks below decide the type of the
                    // result.
                    if (returnValue.IsConvertible && returnValue.Value is string)
                    {
                        calculateFormula = (string)returnValue.Value;
                    }
                    else
                    {
                        // Int, float and double values are converted to decimal so callers get one
                        // numeric type; any other stored value, such as a decimal or a DateTime,
                        // is returned exactly as stored.
                        if (returnValue.Value is Int32 || returnValue.Value is float || returnValue.Value is double)
                        {
                            return Convert.ToDecimal(returnValue.Value, CultureInfo.InvariantCulture);
                        }
                        else
                        {
                            return returnValue.Value;
                        }
                    }
                }

                // Work out the return type based on calculateFormula
                if (Functions.IsNumeric(calculateFormula))
                {
                    // The remaining text decides the return type: numeric text becomes a decimal
                    // using the current culture, text starting with # goes through
                    // Convert.ToDateTime, and anything else is returned as a string.
                    return Convert.ToDecimal(calculateFormula);
                }
                else if (calculateFormula.StartsWith('#'))
                {
                    return Convert.ToDateTime(calculateFormula);
                }
                else
                {
                    return calculateFormula;
                }
            }
            catch
            {
                // Any exception from parsing, conversion, splicing, a missing bracket or an
                // unknown function name ends here as zero with the invalid-formula message.
                return FailedEvaluateResult();
            }
        }

        /// <summary>
        /// Common function for returning a 0 with an error.
        /// </summary>
        /// <returns>0</returns>
        private object FailedEvaluateResult()
        {
            // Returns a boxed int zero, not a decimal, so a caller that tests the type of a failed
            // result sees an int, while CalcError carries the reason.
            m_CalcError = "Invalid formula";
            return 0;
        }

        /// <summary>
        /// Gets the calculate error.
        /// </summary>
        /// <value>Error</value>
        public string CalcError
        {
            get
            {
                // The message stays until the next top-level Evaluate clears it, so it must be
                // read after the call whose failure it describes.
                return m_CalcError;
            }
        }

        /// <summary>
        /// Check whether or not the calculation is a function and if so, evaluate the formula
        /// </summary>
        /// <param name="formula"></param>
        /// <param name="bracketIndex"></param>
        /// <param name="parameterString"></param>
        /// <returns>Whether or not the calculation is a function</returns>
        private bool CheckFunction(ref string formula, int bracketIndex, string parameterString)
        {
            // Returns true when the letters before bracketIndex name a function; the formula is
            // then rewritten in place, with name(params) replaced by the result or an error token,
            // and Evaluate must not evaluate that group again.
            object functionResult = null;
            bool isFunction = false;
            int functionStart = 0;
            int functionEnd = 0;
            // If every character before the bracket is a letter, the scan below ends without a
            // break and the name starts at index 0.
            int i = 0;
            bool isStringFunction = false;

            //Isolate function name 
            for (int j = bracketIndex - 1; j >= 0; j--)
            {
                // Only ASCII letters form a name, so in 2*abs(x) the scan stops at * and the name
                // is abs; a digit, space or underscore also ends the name.
                char c = formula[j];
                if (!((c >= 'a' && c <= 'z') || (c >= 'A' && c <= 'Z')))
                {
                    i = j + 1;
                    break;
                }
            }

            // The previous call's error is cleared so that only the fn method dispatched below can
            // set it for this call.
            m_FunctionError = "";
            // An empty name means a plain grouping bracket, such as one directly after an operator
            // or at the start of the formula.
            string functionString = formula.Substring(i, bracketIndex - i);

            // ContainsFunction decides whether the name is accepted; a non-empty name it rejects
            // reaches the throw below, which Evaluate reports as an invalid formula.
            if (ContainsFunction(functionString, true))
            {
                isFunction = true;

                // Work out which function is required
                object[] args;
                // Arguments are parsed before the name is matched; the return value is the index
                // of the first argument holding an error token, or -1 when every argument parsed.
                int returnErrorParam = PrepareParams(out args, parameterString);

                // No function runs with a failed argument except errormask, which receives the
                // error token in its first argument and handles it itself.
                if (returnErrorParam == -1 || functionString.Equals("errormask", StringComparison.OrdinalIgnoreCase))
                {
                    // Dispatch is on the first letter and then an ignore-case comparison of the
                    // whole name; a name that ContainsFunction accepts but no branch matches
                    // leaves functionResult null.
                    switch (functionString[0])
                    {
                        case 'A':
                        case 'a':
                            if (functionString.EqualsIgnoreCase("abs"))
                            {
                                functionResult = fnAbs(args);
                            }
                            else if (functionString.EqualsIgnoreCase("average"))
                            {
                                functionResult = fnAverage(args);
                            }
                            break;
                        case 'C':
                        case 'c':
                            if (functionString.EqualsIgnoreCase("concat"))
                            {
                                // Functions that build text are flagged so their result is
                                // converted with ToCalcString and stored through AddVariableString
                                // rather than AddVariable.
                                functionResult = fnConcat(args);
                                isStringFunction = true;
                            }
                            else if (functionString.EqualsIgnoreCase("count"))
                            {
                                functionResult = fnCount(args);
                            }
                            else if (functionString.EqualsIgnoreCase("chr"))
                            {
                                functionResult = fnChr(args);
                                isStringFunction = true;
                            }
                            else if (functionString.EqualsIgnoreCase("countnumber"))
                            {
                                functionResult = fnCountNumber(args);
                            }
                            else if (functionString.EqualsIgnoreCase("countif"))
                            {
                                functionResult = fnCountIf(args);
                            }
                            else if (functionString.EqualsIgnoreCase("contains"))
                            {
                                functionResult = fnContains(args);
                            }
                            break;
                        case 'D':
                        case 'd':
                            if (functionString.EqualsIgnoreCase("datediff"))
                            {
                                functionResult = fnDateDiff(args);
                            }
                            else if (functionString.EqualsIgnoreCase("dateadd"))
                            {
                                functionResult = fnDateAdd(args);
                            }
                            break;
                        case 'E':
                        case 'e':
                            if (functionString.EqualsIgnoreCase("errormask"))
                            {
                                functionResult = fnErrorMask(args);
                            }
                            else if (functionString.EqualsIgnoreCase("endswith"))
                            {
                                functionResult = fnEndsWith(args);
                            }
                            break;
                        case 'F':
                        case 'f':
                            if (functionString.EqualsIgnoreCase("format"))
                            {
                                functionResult = fnFormat(args);
                                isStringFunction = true;
                            }
                            else if (functionString.EqualsIgnoreCase("first"))
                            {
                                functionResult = fnFirst(args);
                            }
                            break;
                        case 'I':
                        case 'i':
                            if (functionString.EqualsIgnoreCase("iif"))
                            {
                                // iif parses its arguments a second time with stack tokens left
                                // unresolved, so the chosen branch can be passed on as its token
                                // rather than as the resolved value; the resolved args still
                                // supply the condition.
                                object[] rawArgs;
                                returnErrorParam = PrepareParams(out rawArgs, parameterString, true);
                                functionResult = fnIIf(args, rawArgs);
                            }
                            else if (functionString.EqualsIgnoreCase("istrue"))
                            {
                                functionResult = fnIsTrue(args);
                            }
                            else if (functionString.EqualsIgnoreCase("isequal"))
                            {
                                functionResult = fnIsEqual(args);
                            }
                            else if (functionString.EqualsIgnoreCase("isnotequal"))
                            {
                                functionResult = fnIsNotEqual(args);
                            }
                            else if (functionString.EqualsIgnoreCase("isgreaterthan"))
                            {
                                functionResult = fnIsGreaterThan(args);
                            }
                            else if (functionString.EqualsIgnoreCase("isgreaterthanorequalto"))
                            {
                                functionResult = fnIsGreaterThanOrEqualTo(args);
                            }
                            else if (functionString.EqualsIgnoreCase("islessthan"))
                            {
                                functionResult = fnIsLessThan(args);
                            }
                            else if (functionString.EqualsIgnoreCase("islessthanorequalto"))
                            {
                                functionResult = fnIsLessThanOrEqualTo(args);
                            }
                            break;
                        case 'J':
                        case 'j':
                            if (functionString.EqualsIgnoreCase("join"))
                            {
                                functionResult = fnJoin(args);
                                isStringFunction = true;
                            }
                            else if (functionString.EqualsIgnoreCase("joinand"))
                            {
                                functionResult = fnJoinAnd(args);
                                isStringFunction = true;
                            }
                            break;
                        case 'L':
                        case 'l':
                            if (functionString.EqualsIgnoreCase("last"))
                            {
                                functionResult = fnLast(args);
                            }
                            else if (functionString.EqualsIgnoreCase("left"))
                            {
                                functionResult = fnLeft(args);
                            }
                            else if (functionString.EqualsIgnoreCase("len") || functionString.EqualsIgnoreCase("length"))
                            {
                                functionResult = fnLen(args);
                            }
                            else if (functionString.EqualsIgnoreCase("localtoutc"))
                            {
                                functionResult = fnLocalToUtc(args);
                            }
                            break;
                        case 'M':
                        case 'm':
                            if (functionString.EqualsIgnoreCase("min"))
                            {
                                functionResult = fnMin(args);
                            }
                            else if (functionString.EqualsIgnoreCase("max"))
                            {
                                functionResult = fnMax(args);
                            }
                            break;
                        case 'N':
                        case 'n':
                            if (functionString.EqualsIgnoreCase("now"))
                            {
                                // now, today, utcnow and utctoday take no arguments; any given are
                                // still parsed and can block the call with an error token, but are
                                // otherwise unused.
                                functionResult = fnNow();
                            }
                            else if (functionString.EqualsIgnoreCase("notcontains"))
                            {
                                functionResult = fnNotContains(args);
                            }
                            break;
                        case 'P':
                        case 'p':
                            if (functionString.EqualsIgnoreCase("propercase"))
                            {
                                functionResult = fnProperCase(args);
                                isStringFunction = true;
                            }
                            break;
                        case 'R':
                        case 'r':
                            if (functionString.EqualsIgnoreCase("replace"))
                            {
                                functionResult = fnReplace(args);
                                isStringFunction = true;
                            }
                            else if (functionString.EqualsIgnoreCase("round"))
                            {
                                functionResult = fnRound(args);
                            }
                            else if (functionString.EqualsIgnoreCase("rangeindex"))
                            {
                                functionResult = fnRangeIndex(args);
                            }
                            else if (functionString.EqualsIgnoreCase("right"))
                            {
                                functionResult = fnRight(args);
                            }
                            break;
                        case 'S':
                        case 's':
                            if (functionString.EqualsIgnoreCase("substring"))
                            {
                                functionResult = fnSubstring(args);
                                isStringFunction = true;
                            }
                            else if (functionString.EqualsIgnoreCase("sum"))
                            {
                                functionResult = fnSum(args);
                            }
                            else if (functionString.EqualsIgnoreCase("stringcontains"))
                            {
                                functionResult = fnStringContains(args);
                            }
                            else if (functionString.EqualsIgnoreCase("startswith"))
                            {
                                functionResult = fnStartsWith(args);
                            }
                            break;
                        case 'T':
                        case 't':
                            if (functionString.EqualsIgnoreCase("today"))
                            {
                                functionResult = fnToday();
                            }
                            else if (functionString.EqualsIgnoreCase("trim"))
                            {
                                functionResult = fnTrim(args);
                                isStringFunction = true;
                            }
                            break;
                        case 'U':
                        case 'u':
                            if (functionString.EqualsIgnoreCase("utctoday"))
                            {
                                functionResult = fnUtcToday();
                            }
                            else if (functionString.EqualsIgnoreCase("utcnow"))
                            {
                                functionResult = fnUtcNow();
                            }
                            else if (functionString.EqualsIgnoreCase("utctolocal"))
                            {
                                functionResult = fnUtcToLocal(args);
                            }
                            break;
                    }

                    // Results are stored as values the surrounding text can carry, so later passes
                    // can parse around them.
                    if (string.IsNullOrEmpty(m_FunctionError))
                    {
                        // A string result that already starts with {s, as iif can return, is
                        // spliced as it is instead of being stored a second time.
                        if (!(functionResult is string && ((string)functionResult).StartsWith("{s", StringComparison.Ordinal)))
                        {
                            if (isStringFunction)
                            {
                                functionResult = AddVariableString(ToCalcString(functionResult));
                            }
                            else
                            {
                                functionResult = AddVariable(functionResult);
                            }
                        }
                    }
                    else
                    {
                        // A function error becomes a new {eN} token, which Evaluate later finds in
                        // the error table unless an enclosing errormask removes it first.
                        functionResult = AddFunctionError(m_FunctionError);
                    }
                }
                else
                {
                    // The first failed argument's token replaces the whole call, so an error deep
                    // in nested calls travels outward one call at a time until errormask or
                    // Evaluate's error check meets it.
                    functionResult = args[returnErrorParam];
                }

                // The cut runs from the start of the name to the first closing bracket after the
                // opening one, which is the group's own because the group is innermost; text after
                // it is kept.
                functionStart = bracketIndex - functionString.Length;
                functionEnd = formula.IndexOf(')', bracketIndex);
                formula = Functions.Left(formula, functionStart) + functionResult.ToString() + formula.Substring(functionEnd + 1);
            } else if (!string.IsNullOrEmpty(functionString))
            {
                // Letters before a bracket that do not form a known function are rejected rather
                // than treated as a grouping bracket.
                throw new Exception("Invalid function name");
            }

            return isFunction;
        }

        /// <summary>
        /// Prepare params array from params string
        /// </summary>
        /// <param name="args">array of objects to return</param>
        /// <param name="paramstring">comma delimited string of values</param>
        /// <param name="retainReference">Whether to retain system references</param>
        /// <returns>Param index of error if one occurs</returns>
        private int PrepareParams(out object[] args, string paramstring, bool retainReference = false)
        {
            // Each comma-separated part is trimmed and typed in this order: an error token is
            // kept, a quoted string is unquoted, a #date# literal is parsed, text with an operator
            // is evaluated, a stack token is resolved, and other text must be numeric or it
            // becomes an error token. Numeric text stays a trimmed string.
            int returnErrorParam = -1;
            // The caller's error is saved and cleared, so a message set while evaluating an
            // argument can be detected below and then rolled back before returning.
            string savedError = m_CalcError;
            m_CalcError = "";

            if (!string.IsNullOrEmpty(paramstring))
            {
                // Every comma separates arguments, with no handling of quotes at this point; an
                // empty or null parameter string gives an empty array, so fn methods that index
                // args[0] throw and take their error paths.
                string[] parameters = paramstring.Split(m_CommaArray);
                args = new object[parameters.Length];
                for (int i = 0; i < args.Length; i++)
                {
                    string paramValue = parameters[i].Trim();
                    args[i] = paramValue;
                    // Error tokens passed up from an inner call are kept as they are, and the
                    // first one's index is what CheckFunction splices in place of a result.
                    if ((paramValue.StartsWith("{e", StringComparison.Ordinal))
                            && (paramValue.EndsWith('}')))
                    {
                        if (returnErrorParam == -1)
                            returnErrorParam = i;
                        continue;
                    }
                    else if (paramValue.StartsWith('"') && paramValue.EndsWith('"'))
                    {
                        // Only the outer quotes are removed. A quoted stack token is resolved to
                        // its stored value unless retainReference is set, in which case the token
                        // text itself is kept.
                        paramValue = paramValue.Substring(1, paramValue.Length - 2);
                        if ((paramValue.StartsWith("{s", StringComparison.Ordinal))
                            && (paramValue.EndsWith('}')))
                        {
                            if (retainReference)
                            {
                                args[i] = paramValue;
                            }
                            else
                            {
                                args[i] = GetStackValue(paramValue).Value;
                            }
                        }
                        else
                        {
                            args[i] = paramValue;
                        }
                    } else if (paramValue.StartsWith('#') && paramValue.EndsWith('#'))
                    {
                        // Both # marks are trimmed before parsing with the current culture; text
                        // that does not parse keeps its # marks and stays a string.
                        args[i] = paramValue.Trim('#');

                        DateTime checkDate;
                        if (DateTime.TryParse(((string)args[i]), out checkDate))
                        {
                            args[i] = checkDate;
                        }
                        else
                        {
                            args[i] = paramValue;
                        }
                    }
                    else if (paramValue.IndexOf('+') > -1 || paramValue.IndexOf('-') > -1 ||
                        paramValue.IndexOf('*') > -1 || paramValue.IndexOf('/') > -1 || paramValue.IndexOf('^') > -1
                        || paramValue.ContainsIgnoreCase("mod"))
                    {
                        // Any argument containing an operator character or the letters mod in any
                        // case is evaluated as an expression with the shared error state, so -2
                        // and 2*3 become the text of their values. A failure replaces the argument
                        // with a new error token carrying the evaluation's message.
                        args[i] = Evaluate(paramValue, false).ToString();
                        if (!string.IsNullOrEmpty(m_CalcError))
                        {
                            args[i] = AddFunctionError(m_CalcError);
                            if (returnErrorParam == -1)
                                returnErrorParam = i;
                        }
                    }
                    else if ((paramValue.StartsWith("{s", StringComparison.Ordinal))
                            && (paramValue.EndsWith('}')))
                    {
                        // Stack tokens resolve to the stored object, which can be a non-string
                        // such as a DateTime or decimal, unless retainReference asks for the token
                        // text.
                        if (retainReference)
                        {
                            args[i] = paramValue;
                        }
                        else
                        {
                            args[i] = GetStackValue(paramValue).Value;
                        }
                    }
                    else if (!Functions.IsNumeric(paramValue))
                    {
                        // Anything left must be numeric; a failure here also sets returnErrorParam
                        // if no earlier argument did, and the message quotes the offending text.
                        if (returnErrorParam == -1)
                            returnErrorParam = i;
                        args[i] = AddFunctionError("Invalid parameter '" + paramValue + "'.");
                    }
                }
            }
            else
            {
                args = new object[0];
            }

            // Restoring the caller's message keeps an argument's failure out of CalcError; the
            // failure survives only as the error token stored in args.
            m_CalcError = savedError;
            return returnErrorParam;
        }

        /// <summary>
        /// Add function error to error table
        /// </summary>
        /// <param name="message"></param>
        /// <returns></returns>
        private string AddFunctionError(string message)
        {
            if (m_ErrorTable == null)
            {
                m_ErrorTable = new Dictionary<string, string>();
            }

            // Tokens take the form {e0}, {e1} and so on, numbered by m_ErrorTableCount, which only
            // a top-level Evaluate resets; Dictionary.Add would throw on a repeated key, and the
            // counter keeps keys distinct.
            string errorID = "{e" + m_ErrorTableCount.ToString() + "}";
            m_ErrorTableCount += 1;
            m_ErrorTable.Add(errorID, message);

            return errorID;
        }

        /// <summary>
        /// Round number with optional precision
        /// </summary>
        /// <param name="args">arguments</param>
        /// <returns>rounded number</returns>
        private decimal fnRound(object[] args)
        {
            // One argument rounds to a whole number and two round to the given number of decimals,
            // with halves going away from zero: 2.5 gives 3, -2.5 gives -3 and round(1.005, 2)
            // gives 1.01. A decimals count outside 0 to 28 or a non-numeric value throws, and 0 is
            // returned without a function error, as it is for no arguments.
            try
            {
                if (args.Length == 1)
                    return Convert.ToDecimal(Math.Round(Convert.ToDecimal(args[0]), MidpointRounding.AwayFromZero));

                if (args.Length > 1)
                    return Convert.ToDecimal(Math.Round(Convert.ToDecimal(args[0]), Convert.ToInt32(args[1]), MidpointRounding.AwayFromZero));
            }
            catch
            {
                // Ignore exceptions
            }
            return 0;
        }

        /// <summary>
        /// Find the index of a range from the bucket
        /// </summary>
        /// <param name="args">arguments</param>
        /// <returns>index</returns>
        private int fnRangeIndex(object[] args)
        {
            // args[0] is the value and the rest are bucket lower bounds; the result is the
            // zero-based index of the last bound the value reaches, and the loop stops at the
            // first bound it does not reach. For rangeindex(15, 0, 10, 20), 15 reaches 0 and 10,
            // so the index is 1. A value below the first bound, or a conversion failure, leaves
            // the index at 0 or where it stood.
            decimal input;
            int index = 0;

            try
            {
                input = Convert.ToDecimal(args[0]);

                for (int i = 1; i < args.Length; i++)
                {
                    if (input >= Convert.ToDecimal(args[i]))
                    {
                        index = i - 1;
                        continue;
                    }
                    break;
                }
            }
            catch
            {
                // Ignore exceptions
            }
            return index;
        }

        /// <summary>
        /// Replace text
        /// </summary>
        /// <param name="args">arguments</param>
        /// <returns>replaced text</returns>
        private string fnReplace(object[] args)
        {
            // Arguments are text, search text and replacement. Empty text gives an empty result
            // and empty search text returns the text unchanged, which also keeps string.Replace
            // from throwing on an empty search value. Matching is ordinal and case-sensitive, and
            // a missing third argument throws and sets the function error.
            try
            {
                string input = ToCalcString(args[0]);
                string replace = ToCalcString(args[1]);

                if (string.IsNullOrEmpty(input))
                    return "";

                if (string.IsNullOrEmpty(replace))
                    return input;

                return input.Replace(replace, ToCalcString(args[2]));
            }
            catch
            {
                m_FunctionError = "Invalid parameter(s) in Replace function.";
                return "";
            }
        }

        /// <summary>
        /// Calculate difference between dates
        /// </summary>
        /// <param name="args">arguments</param>
        /// <returns>datediff</returns>
        private decimal fnDateDiff(object[] args)
        {
            // args[0] picks the method and args[1] and args[2] are the dates; a {NULL} date gives
            // 0. An optional fourth argument equal to 1 returns the absolute value and an optional
            // fifth equal to 1 turns on age mode. Fewer than three arguments or any conversion
            // failure returns 0 without a function error.
            try
            {
                if ((args[1] is string && (string)args[1] == m_NullReference) || (args[2] is string && (string)args[2] == m_NullReference))
                {
                    return 0;
                }

                int method = Convert.ToInt32(args[0].ToString());
                DateTime firstDate = Convert.ToDateTime(args[1]);
                DateTime secondDate = Convert.ToDateTime(args[2]);

                bool absoluteValue = false;
                if (args.Length >= 4)
                    absoluteValue = Convert.ToInt32(args[3]) == 1;

                bool ageMode = false;
                if (args.Length >= 5)
                    ageMode = Convert.ToInt32(args[4]) == 1;

                // In age mode the dates are put in ascending order so the calendar adjustment
                // below always compares the earlier date with the later one; the sign is restored
                // afterwards.
                bool reverseDate = false;
                if (ageMode && firstDate > secondDate)
                {
                    DateTime reverseDateTime = firstDate;
                    firstDate = secondDate;
                    secondDate = reverseDateTime;
                    reverseDate = true;
                }

                decimal result;
                // Method 6 counts Monday-to-Friday days through BusinessDaysUntil; every other
                // method number is handed unchanged to GeneralFunctions.DateDiff.
                if (method == 6)
                {
                    result = Convert.ToDecimal(BusinessDaysUntil(firstDate, secondDate));
                }
                else
                {
                    result = Convert.ToDecimal(GeneralFunctions.DateDiff(method, firstDate, secondDate));
                }

                // Age mode lowers the count by one when the later date has not yet reached the
                // earlier date's position. For method 2 that is a smaller day of the month, so day
                // 10 against day 15 subtracts one; for method 0 the month is compared first and
                // the day only within the same month. Other methods are not adjusted.
                if (ageMode)
                {
                    // Get the number of years rounded up or down to nearest complete date
                    if (method == 2)
                    {
                        // By days
                        if (secondDate.Day < firstDate.Day)
                        {
                            result -= 1;
                        }
                    }
                    else if (method == 0)
                    {
                        // By months
                        if (secondDate.Month < firstDate.Month || (secondDate.Month == firstDate.Month && secondDate.Day < firstDate.Day))
                        {
                            result -= 1;
                        }
                    }
                }

                // A swapped pair gets its sign back, so age mode still reports a later first date
                // as negative unless the absolute value was requested.
                if (reverseDate && !absoluteValue)
                {
                    result = -result;
                }

                return absoluteValue ? Math.Abs(result) : result;
            }
            catch
            {
                return 0;
            }
        }

        /// <summary>
        /// Error mask for when formulas fail
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>Error message</returns>
        private object fnErrorMask(object[] args)
        {
            // errormask(value, fallback) is the only function that runs when an argument holds an
            // error token. For errormask(abs(x), 0), abs leaves the token made for x, its table
            // entry is removed here so Evaluate no longer fails on it, and the result is 0. A
            // missing second argument throws and sets the function error.
            try
            {
                if (args[0] is string && ((string)args[0]).StartsWith("{e", StringComparison.Ordinal) && ((string)args[0]).EndsWith('}'))
                {
                    // Clear the error for the return then continue
                    if (m_ErrorTable != null)
                    {
                        // On error this returns a subsitution string that will be passed on to the option.
                        m_ErrorTable.Remove((string)args[0]);
                    }

                    return args[1];
                }
                // A null or {NULL} first value also yields the fallback, so a missing value and a
                // failed one are masked the same way; any other value passes through unchanged.
                if (args[0] == null || args[0].ToString() == m_NullReference)
                {
                    return args[1];
                }

                return args[0];
            }
            catch
            {
                m_FunctionError = "Invalid parameter(s) in ErrorMask function.";
                return "";
            }
        }

        /// <summary>
        /// Abs function
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>Return the absolute value of the argument</returns>
        private decimal fnAbs(object[] args)
        {
            try
            {
                // Non-numeric input is reported through the function error rather than thrown, so
                // the call becomes an error token; abs(-2.5) gives 2.5.
                if (Functions.IsNumeric(args[0]))
                {
                    return Math.Abs(Convert.ToDecimal(args[0]));
                }
                else
                {
                    m_FunctionError = "Non-numeric value invalid in Abs function.";
                    return 0;
                }
            }
            catch
            {
                m_FunctionError = "Invalid parameter(s) in Abs function.";
                return 0;
            }
        }

        /// <summary>
        /// Returns 1 if the first value is numeric and evaulates to true, 0 otherwise
        /// Or if there are two values, then compares the first two values and evaluates to true, 0 otherwise
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>int</returns>
        private int fnIsTrue(object[] args)
        {
            try
            {
                // With two or more arguments the first two are compared as text ignoring case and
                // the rest are ignored. With one, a numeric value is true when not zero, and text
                // is true only for y, t, yes or true in any case. No arguments throws and gives 0
                // without a function error.
                if (args.Length >= 2)
                {
                    return ToCalcString(args[0]).EqualsIgnoreCase(ToCalcString(args[1])) ? 1 : 0;
                }
                    
                if (Functions.IsNumeric(args[0]))
                {
                    return Convert.ToDouble(args[0]) != 0 ? 1 : 0;
                }

                string trueText = ToCalcString(args[0]).ToLowerInvariant();

                return (trueText == "y" || trueText == "t" || trueText == "yes" || trueText == "true") ? 1 : 0;
            }
            catch
            {
                return 0;
            }
        }

        /// <summary>
        /// Chr function. Return character value of unicode value.
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>string</returns>
        private string fnChr(object[] args)
        {
            try
            {
                // The argument is converted to an int and then to a UTF-16 code unit, so chr(65)
                // gives A; values outside 0 to 65535 throw and set the function error.
                char returnCharacter = Convert.ToChar(Convert.ToInt32(args[0]));
                return returnCharacter.ToString();
            }
            catch
            {
                m_FunctionError = "Invalid parameter(s) in Chr function.";
                return "";
            }
        }

        /// <summary>
        /// Concatenates the string representation of all arguments
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>string</returns>
        private string fnConcat(object[] args)
        {
            try
            {
				// Each argument is turned into text with ToCalcString and {NULL} arguments add
				// nothing, so a, {NULL} and b concatenate to ab; with a single argument the same
				// rule turns {NULL} into an empty string. No arguments give an empty string.
				if (args.Length == 1)
				{
					string value = ToCalcString(args[0]);
					return value == m_NullReference ? string.Empty : value;
				}

				StringBuilder returnValue = new StringBuilder();
				foreach (object arg in args)
				{
					string value = ToCalcString(arg);
                    if (value != m_NullReference)
					{
                        returnValue.Append(value);
					}
				}
                return returnValue.ToString();
            }
            catch
            {
            }
            return string.Empty;
        }

        /// <summary>
        /// Return current date
        /// </summary>
        /// <returns>Today's date</returns>
        private object fnToday()
        {
            // Date part of the current time in LocalTimezone, so near midnight it can differ from
            // utctoday by one day.
            return GetToday();
        }

        /// <summary>
        /// Return current date (UTC)
        /// </summary>
        /// <returns>Today's date</returns>
        private object fnUtcToday()
        {
            // Date part of the current UTC time, independent of LocalTimezone.
            return DateTime.UtcNow.Date;
        }

        /// <summary>
        /// Return current time
        /// </summary>
        /// <returns>Current date and time</returns>
        private object fnNow()
        {
            // Current time shifted from UTC into LocalTimezone, with its time of day kept.
            return GetNow();
        }

        /// <summary>
        /// Current UTC time with its time of day, independent of LocalTimezone.
        /// </summary>
        private object fnUtcNow()
        {
            return DateTime.UtcNow;
        }


        /// <summary>
        /// Add date/time paramater
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>return the new date/time</returns>
        private object fnDateAdd(object[] args)
        {
            // Today in LocalTimezone is the value returned whenever the call fails, alongside a
            // function error, so the result is still a date.
            DateTime returnDate = GetToday();

            try
            {
                // args[2] is the base date, args[1] the amount and args[0] the method; a {NULL}
                // base date is an error rather than a default.
                if (args[2] is string && (string)args[2] == m_NullReference)
                {
                    m_FunctionError = "Invalid third parameter in DateAdd function.";
                    return returnDate;
                }

                returnDate = Convert.ToDateTime(args[2]);

                // Method 6 is matched on its text, so only an argument whose text is exactly 6
                // takes the business-day path; every other method goes to
                // GeneralFunctions.DateAdd.
                if (ToCalcString(args[0]) == "6")
                {
                    // Business days
                    DateTime result = returnDate;
                    int daysCount = Convert.ToInt32(args[1]);

                    // Steps one calendar day at a time in the direction of the amount's sign and
                    // counts down only on Monday to Friday, DayOfWeek 1 to 5. From a Friday,
                    // adding 1 passes Saturday and Sunday and stops on Monday; an amount of 0
                    // returns the base date unchanged, time of day included.
                    while (daysCount != 0)
                    {
                        result = result.AddDays(daysCount < 0 ? -1 : 1);
                        if ((int)result.DayOfWeek < 6 && (int)result.DayOfWeek > 0)
                        {
                            if (daysCount > 0)
                            {
                                daysCount--;
                            }
                            else
                            {
                                daysCount++;
                            }
                        }
                    }

                    return result;
                }

                // The amount is passed as a double, so a fractional amount reaches
                // GeneralFunctions.DateAdd as it is.
                return GeneralFunctions.DateAdd(Convert.ToInt32(args[0]), Convert.ToDouble(args[1]), returnDate);
            }
            catch
            {
                m_FunctionError = "Invalid parameter(s) in DateAdd function.";
            }
            return returnDate;
        }

        /// <summary>
        /// Format string function 
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>Formatted string</returns>
        private string fnFormat(object[] args)
        {
            // A missing or {NULL} value formats to an empty string. Any exception, including a
            // missing pattern argument, also gives an empty string without a function error.
            try
            {
                string returnValue;

                if (args[0] == null || args[0].ToString() == m_NullReference)
                {
                    return "";
                }

                string pattern = ToCalcString(args[1]);
                // Case issue <%Data%>
                if (pattern.IndexOf("mmmm") > -1)
                {
                    // Only a run of four lower-case m characters is rewritten to MMMM; shorter
                    // runs are passed on as written.
                    pattern = pattern.Replace("mmmm", "MMMM");
                }

                // The sign patterns +, -, +- and +-+- go to Answer.FormatData instead of
                // GeneralFunctions.Format, whatever the type of the value.
                if (pattern == "+" || pattern == "-" || pattern == "+-" || pattern == "+-+-")
                {
                    returnValue = Answer.FormatData(args[0], pattern);
                    return returnValue;
                }
                else if (args[0] is string)
                {
                    // Check if string is numeric or date or neither
                    returnValue = (string)args[0];
                    // String values are classified in order: numeric text is formatted as a
                    // decimal, then text that DateTime.TryParse accepts in the current culture is
                    // formatted as a date, and only then as plain text. Non-string values, such as
                    // a resolved DateTime, go straight to GeneralFunctions.Format.
                    if (Functions.IsNumeric(returnValue))
                    {
                        returnValue = GeneralFunctions.Format(Convert.ToDecimal(returnValue), pattern);
                        return returnValue;
                    } else
                    {
                        DateTime result;
                        if (DateTime.TryParse(returnValue, out result))
                        {
                            returnValue = GeneralFunctions.Format(result, pattern);
                            return returnValue;
                        }
                        returnValue = GeneralFunctions.Format(returnValue, pattern);
                        return returnValue;
                    }
                }
                else
                {
                    returnValue = GeneralFunctions.Format(args[0], pattern);
                }

                return returnValue;
            }
            catch
            {
                return "";
            }
        }

        /// <summary>
        /// Checks if the string is equal to the first one
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>return 1 or 0</returns>
        private int fnIsEqual(object[] args)
        {
            try
            {
                object fixedValue;
                int argCount = args.Length;
                bool isNumeric = true;
                bool isDate = true;

                // Every argument is compared with the first and 1 is returned only when all match;
                // a single argument gives 1 and no arguments are an error.
                if (argCount < 1)
                {
                    m_FunctionError = "Invalid parameter(s) in IsEqual function.";
                    return 0;
                }

                // First we need to know the type of the arguments
                // If they are all numeric or date or neither we can use that comparison
                for (int i = 0; i < argCount; i++)
                {
                    // One comparison mode is chosen for the whole list: decimal when every
                    // argument is numeric, DateTime when every one is a date, and text otherwise.
                    // isequal(1, 1.0) is therefore 1, while a single text argument pushes every
                    // comparison to text.
                    object arg = args[i];

                    // A null or {NULL} argument is rewritten to an empty string in the caller's
                    // array and forces text comparison for the whole list.
                    if (arg == null || (arg is string && (string)arg == m_NullReference))
                    {
                        // If empty Crystal treats as EMPTY string.
                        args[i] = "";

                        isNumeric = false;
                        isDate = false;
                    }

                    if (isNumeric && !Functions.IsNumeric(arg))
                    {
                        isNumeric = false;
                    }

                    if (isDate && !Functions.IsDate(arg))
                    {
                        isDate = false;
                    }
                }

                fixedValue = args[0];
                for (int i = 1; i < argCount; i++)
                {
                    object arg = args[i];

                    if (isNumeric)
                    {
                        if (Convert.ToDecimal(fixedValue) != Convert.ToDecimal(arg))
                        {
                            return 0;
                        }
                    }
                    else if (isDate)
                    {
                        if (Convert.ToDateTime(fixedValue) != Convert.ToDateTime(arg))
                        {
                            return 0;
                        }
                    }
                    else
                    {
                        // Text comparison uses the string inequality operator, which is ordinal
                        // and case-sensitive, so a and A differ here, unlike in istrue, contains
                        // or countif.
                        if (ToCalcString(fixedValue) != ToCalcString(arg))
                        {
                            return 0;
                        }
                    }
                }

                return 1;
            }
            catch
            {
                m_FunctionError = "Invalid parameter(s) in IsEqual function.";
                return 0;
            }
        }

        /// <summary>
        /// Checks if string arguments are not equal
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>return 1 or 0</returns>
        private int fnIsNotEqual(object[] args)
        {
            try
            {
                // Exactly two arguments are required. fnIsEqual's result is inverted and its error
                // message is reworded to name IsNotEqual; when that error is set, CheckFunction
                // discards the inverted 1 and splices an error token instead.
                if (args.Length != 2)
                {
                    m_FunctionError = "Invalid parameter(s) in IsNotEqual function.";
                    return 0;
                }

                int returnValue = fnIsEqual(args);

                if (m_FunctionError != null && m_FunctionError.IndexOf(" IsEqual ", StringComparison.Ordinal) > -1)
                {
                    m_FunctionError = m_FunctionError.Replace(" IsEqual ", " IsNotEqual ");
                }

                return returnValue == 0 ? 1 : 0;
            }
            catch
            {
                m_FunctionError = "Invalid parameter(s) in IsNotEqual function.";
                return 0;
            }
        }

        /// <summary>
        /// Checks IsGreaterThan from the two values passed.
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>return 1 or 0</returns>
        private int fnIsGreaterThan(object[] args)
        {
            try
            {
                object firstValue;
                object secondValue;
                bool returnIsGreaterThan = false;

                // Exactly two arguments. Missing or {NULL} values become empty strings; both
                // numeric compares as decimals, both dates as DateTime, and anything else with
                // string.Compare in the current culture. So isgreaterthan(10, 9) is 1, whereas as
                // text 10 sorts before 9.
                if (args.Length != 2)
                {
                    m_FunctionError = "Invalid parameter(s) in IsGreaterThan function.";
                    return 0;
                }

                if (args[0] == null || args[0].ToString() == m_NullReference)
                {
                    firstValue = "";
                }
                else
                {
                    firstValue = args[0];
                }

                if (args[1] == null || args[1].ToString() == m_NullReference)
                {
                    secondValue = "";
                } else
                {
                    secondValue = args[1];
                }

                // Reasons for using greater than.
                if (Functions.IsNumeric(firstValue) && Functions.IsNumeric(secondValue))
                {
                    if (Convert.ToDecimal(firstValue) > Convert.ToDecimal(secondValue))
                    {
                        returnIsGreaterThan = true;
                    }
                }
                else if (Functions.IsDate(firstValue) && Functions.IsDate(secondValue))
                {
                    if ((Convert.ToDateTime(firstValue) > Convert.ToDateTime(secondValue)))
                    {
                        returnIsGreaterThan = true;
                    }
                }
                else
                {
                    if ((string.Compare(ToCalcString(firstValue), ToCalcString(secondValue)) > 0))
                    {
                        returnIsGreaterThan = true;
                    }
                }

                return returnIsGreaterThan ? 1 : 0;
            }
            catch
            {
                m_FunctionError = "Invalid parameter(s) in IsGreaterThan function.";
                return 0;
            }
        }

        /// <summary>
        /// Checks IsGreaterThanOrEqualTo from the two values passed.
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>return 1 or 0</returns>
        private int fnIsGreaterThanOrEqualTo(object[] args)
        {
            try
            {
                object firstValue;
                object secondValue;
                bool isGreaterThanOrEqualTo = false;

                // Same null handling and three-way type choice as isgreaterthan, using >= at each
                // step; for equal numbers such as 2 and 2.00 the decimal comparison gives 1.
                if (args.Length != 2)
                {
                    m_FunctionError = "Invalid parameter(s) in IsGreaterThanOrEqualTo function.";
                    return 0;
                }

                if (args[0] == null || args[0].ToString() == m_NullReference)
                {
                    firstValue = "";
                }
                else
                {
                    firstValue = args[0];
                }

                if (args[1] == null || args[1].ToString() == m_NullReference)
                {
                    secondValue = "";
                }
                else
                {
                    secondValue = args[1];
                }

                if (Functions.IsNumeric(firstValue) && Functions.IsNumeric(secondValue))
                {
                    if (Convert.ToDecimal(firstValue) >= Convert.ToDecimal(secondValue))
                    {
                        isGreaterThanOrEqualTo = true;
                    }
                }
                else if (Functions.IsDate(firstValue) && Functions.IsDate(secondValue))
                {
                    if ((Convert.ToDateTime(firstValue) >= Convert.ToDateTime(secondValue)))
                    {
                        isGreaterThanOrEqualTo = true;
                    }
                }
                else
                {
                    if ((string.Compare(ToCalcString(firstValue), ToCalcString(secondValue)) >= 0))
                    {
                        isGreaterThanOrEqualTo = true;
                    }
                }

                return isGreaterThanOrEqualTo ? 1 : 0;
            }
            catch
            {
                m_FunctionError = "Invalid parameter(s) in IsGreaterThanOrEqualTo function.";
                return 0;
            }
        }

        /// <summary>
        /// Checks IsLessThan from the two values passed.
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>return 1 or 0</returns>
        private int fnIsLessThan(object[] args)
        {
            try
            {
                object firstValue;
                object secondValue;
                bool isLessThan = false;

                // Mirror of isgreaterthan using <; anything but two arguments sets the function
                // error and gives 0.
                if (args.Length != 2)
                {
                    m_FunctionError = "Invalid parameter(s) in IsLessThan function.";
                    return 0;
                }

                if (args[0] == null || args[0].ToString() == m_NullReference)
                {
                    firstValue = "";
                }
                else
                {
                    firstValue = args[0];
                }

                if (args[1] == null || args[1].ToString() == m_NullReference)
                {
                    secondValue = "";
                }
                else
                {
                    secondValue = args[1];
                }

                if (Functions.IsNumeric(firstValue) && Functions.IsNumeric(secondValue))
                {
                    if (Convert.ToDecimal(firstValue) < Convert.ToDecimal(secondValue))
                    {
                        isLessThan = true;
                    }
                }
                else if (Functions.IsDate(firstValue) && Functions.IsDate(secondValue))
                {
                    if ((Convert.ToDateTime(firstValue) < Convert.ToDateTime(secondValue)))
                    {
                        isLessThan = true;
                    }
                }
                else
                {
                    if ((string.Compare(ToCalcString(firstValue), ToCalcString(secondValue)) < 0))
                    {
                        isLessThan = true;
                    }
                }

                return isLessThan ? 1 : 0;
            }
            catch
            {
                m_FunctionError = "Invalid parameter(s) in IsLessThan function.";
                return 0;
            }
        }

        /// <summary>
        /// Checks IsLessThanOrEqualTo from the two values passed.
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>return 1 or 0</returns>
        private int fnIsLessThanOrEqualTo(object[] args)
        {
            try
            {
                object firstValue;
                object secondValue;
                bool isLessThanOrEqualTo = false;

                // Mirror of isgreaterthanorequalto using <=; the text comparison goes through
                // string.Compare, which is culture-sensitive and case-sensitive.
                if (args.Length != 2)
                {
                    m_FunctionError = "Invalid parameter(s) in IsLessThanOrEqualTo function.";
                    return 0;
                }

                if (args[0] == null || args[0].ToString() == m_NullReference)
                {
                    firstValue = "";
                }
                else
                {
                    firstValue = args[0];
                }

                if (args[1] == null || args[1].ToString() == m_NullReference)
                {
                    secondValue = "";
                }
                else
                {
                    secondValue = args[1];
                }

                if (Functions.IsNumeric(firstValue) && Functions.IsNumeric(secondValue))
                {
                    if (Convert.ToDecimal(firstValue) <= Convert.ToDecimal(secondValue))
                    {
                        isLessThanOrEqualTo = true;
                    }
                }
                else if (Functions.IsDate(firstValue) && Functions.IsDate(secondValue))
                {
                    if ((Convert.ToDateTime(firstValue) <= Convert.ToDateTime(secondValue)))
                    {
                        isLessThanOrEqualTo = true;
                    }
                }
                else
                {
                    if ((string.Compare(ToCalcString(firstValue), ToCalcString(secondValue)) <= 0))
                    {
                        isLessThanOrEqualTo = true;
                    }
                }

                return isLessThanOrEqualTo ? 1 : 0;
            }
            catch
            {
                m_FunctionError = "Invalid parameter(s) in IsLessThanOrEqualTo function.";
                return 0;
            }
        }

        /// <summary>
        /// Extracts first value from a pipe delimited string
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>first value in the string</returns>
        private string fnFirst(object[] args)
        {
            try
            {
                // Exactly one argument; the text before the first pipe is returned, so a|b|c gives
                // a and text with no pipe is returned whole. Empty text or {NULL} gives an empty
                // string.
                if (args.Length != 1)
                {
                    m_FunctionError = "Invalid parameter(s) in First function.";
                    return "";
                }

                string value = ToCalcString(args[0]);
				if (string.IsNullOrEmpty(value) || value == m_NullReference)
				{
					return string.Empty;
				}

				return value.Split(m_PipeArray)[0];
            }
            catch
            {
                m_FunctionError = "Invalid parameter(s) in First function.";
                return "";
            }
        }

        /// <summary>
        /// Extracts last value from a pipe delimited string
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>last value in the string</returns>
        private string fnLast(object[] args)
        {
            try
            {
                // The text after the last pipe is returned, so a|b|c gives c; a trailing pipe, as
                // in a|b|, gives an empty string because Split keeps the empty last item.
                if (args.Length != 1)
                {
                    m_FunctionError = "Invalid parameter(s) in Last function.";
                    return "";
                }

                string value = ToCalcString(args[0]);
				if (string.IsNullOrEmpty(value) || value == m_NullReference)
				{
					return string.Empty;
				}

				string[] values = value.Split(m_PipeArray);
				return values[values.Length - 1];
            }
            catch
            {
                m_FunctionError = "Invalid parameter(s) in Last function.";
                return "";
            }
        }

        /// <summary>
        /// Returns a substring
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>substring</returns>
        private string fnSubstring(object[] args)
        {
            try
            {
                string firstString;
                // Positions are 1-based: substring(hello, 2, 3) reads from index 1 and returns
                // ell, and substring(hello, 2) returns ello because the length becomes 5 + 1 - 2 =
                // 4.
                int startIndex = 1;
                int length = 0;

                if (args.Length < 2 || args.Length > 3)
                {
                    m_FunctionError = "Invalid parameter(s) in Substring function.";
                    return "";
                }

                if (args[0] == null || args[0].ToString() == m_NullReference)
                {
                    firstString = "";
                }
                else
                {
                    firstString = ToCalcString(args[0]);
                }

                // An empty start argument keeps the default start of 1; a given start must be
                // numeric and lie between 1 and the text length, so any numeric start on empty
                // text fails.
                if (!string.IsNullOrEmpty(Convert.ToString(args[1])))
                {
                    if (!Functions.IsNumeric(args[1]))
                    {
                        m_FunctionError = "Invalid parameter(s) in Substring function.";
                        return "";
                    }

                    if (Convert.ToInt32(args[1]) < 1 || Convert.ToInt32(args[1]) > firstString.Length)
                    {
                        m_FunctionError = "Invalid parameter(s) in Substring function.";
                        return "";
                    }

                    startIndex = Convert.ToInt32(args[1]);
                }

                // With two arguments the length runs to the end of the text; with three it stays 0
                // unless the third argument sets it.
                if (args.Length == 2)
                {
                    length = firstString.Length + 1 - startIndex;
                }

                // A given length must be a non-negative number; an empty third argument leaves the
                // length at 0, which returns an empty string.
                if (args.Length == 3 && !string.IsNullOrEmpty(Convert.ToString(args[2])))
                {
                    if (!Functions.IsNumeric(args[2]))
                    {
                        m_FunctionError = "Invalid parameter(s) in Substring function.";
                        return "";
                    }

                    if (Convert.ToInt32(args[2]) < 0)
                    {
                        m_FunctionError = "Invalid parameter(s) in Substring function.";
                        return "";
                    }

                    length = Convert.ToInt32(args[2]);

                }

                // The range must end within the text, so start plus length may reach at most the
                // text length plus one: substring(hello, 4, 3) fails because 4 + 3 = 7 exceeds 6.
                if (startIndex + length > firstString.Length + 1)
                {
                    m_FunctionError = "Invalid parameter(s) in Substring function.";
                    return "";
                }

                return firstString.Substring(startIndex - 1, length);
            }
            catch
            {
                m_FunctionError = "Invalid parameter(s) in Substring function.";
                return "";
            }
        }

        /// <summary>
        /// Returns left part of a string
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>string</returns>
        private string fnLeft(object[] args)
        {
            try
            {
                string operandLeft;
                int distance = 0;

                // Requires text and a non-negative count; the count is capped at the text length,
                // so left(abc, 5) gives abc and left(abc, 0) gives an empty string. A missing or
                // empty count is an error.
                if (args.Length != 2)
                {
                    m_FunctionError = "Invalid parameter(s) in Left function.";
                    return "";
                }

                if (args[0] == null || args[0].ToString() == m_NullReference)
                {
                    operandLeft = "";
                }
                else
                {
                    operandLeft = ToCalcString(args[0]);
                }

                if (!string.IsNullOrEmpty(Convert.ToString(args[1])))
                {
                    if (!Functions.IsNumeric(args[1]))
                    {
                        m_FunctionError = "Invalid parameter(s) in Left function.";
                        return "";
                    }
                    if (Convert.ToInt32(args[1]) < 0)
                    {
                        m_FunctionError = "Invalid parameter(s) in Left function.";
                        return "";
                    }

                    distance = Convert.ToInt32(args[1]);
                }
                else
                {
                    m_FunctionError = "Invalid parameter(s) in Left function.";
                    return "";
                }

                if (distance > operandLeft.Length)
                {
                    distance = operandLeft.Length;
                }

                return operandLeft.Substring(0, distance);
            }
            catch
            {
                m_FunctionError = "Invalid parameter(s) in Left function.";
                return "";
            }
        }

        /// <summary>
        /// Returns right part of a string
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>string</returns>
        private string fnRight(object[] args)
        {
            try
            {
                string operandRight;
                int distance = 0;

                // Same argument rules as left, taking characters from the end of the text.
                if (args.Length != 2)
                {
                    m_FunctionError = "Invalid parameter(s) in Right function.";
                    return "";
                }

                if (args[0] == null || args[0].ToString() == m_NullReference)
                {
                    operandRight = "";
                }
                else
                {
                    operandRight = ToCalcString(args[0]);
                }

                if (!string.IsNullOrEmpty(Convert.ToString(args[1])))
                {
                    if (!Functions.IsNumeric(args[1]))
                    {
                        m_FunctionError = "Invalid parameter(s) in Right function.";
                        return "";
                    }
                    if (Convert.ToInt32(args[1]) < 0)
                    {
                        m_FunctionError = "Invalid parameter(s) in Right function.";
                        return "";
                    }

                    distance = Convert.ToInt32(args[1]);
                }
                else
                {
                    m_FunctionError = "Invalid parameter(s) in Right function.";
                    return "";
                }

                if (distance > operandRight.Length)
                {
                    distance = operandRight.Length;
                }

                // The start is the text length minus the capped count, so right(hello, 3) starts
                // at index 5 - 3 = 2 and returns llo.
                return operandRight.Substring(operandRight.Length - distance, distance);
            }
            catch
            {
                m_FunctionError = "Invalid parameter(s) in Right function.";
                return "";
            }
        }

        /// <summary>
        /// Converts a string to proper case
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>string</returns>
        private string fnProperCase(object[] args)
        {
            try
            {
                string sourceString;
                string returnString = "";
                List<int> charPos = new List<int>();

                // Takes the text, an optional pipe list of words to keep in lower case and an
                // optional pipe list of prefixes after which a letter is raised; more than three
                // or no arguments is an error.
                if (args.Length < 1 || args.Length > 3)
                {
                    m_FunctionError = "Invalid parameter(s) in ProperCase function.";
                    return "";
                }

                if (args[0] == null || args[0].ToString() == m_NullReference)
                {
                    sourceString = "";
                }
                else
                {
                    sourceString = ToCalcString(args[0]);
                }

                // The whole text is lower-cased and passed through Functions.ToTitleCase before
                // either list is applied, so both lists work on title-cased text.
                sourceString = Functions.ToTitleCase(sourceString.ToLower());

                string match;
                // Each listed word is normalised the same way as the text and compared with whole
                // space-separated words; matching words are lowered everywhere except the first
                // word, since the loop starts at index 1.
                if (args.Length >= 2 && !string.IsNullOrEmpty(Convert.ToString(args[1])))
                {
                    foreach (string matchParam in ToCalcString(args[1]).Split(m_PipeArray))
                    {
                        if (!string.IsNullOrEmpty(matchParam))
                        {
                            match = matchParam.Trim().Trim('"');
                            match = Functions.ToTitleCase(match.ToLower());

                            string[] parts = sourceString.Split(' ');
                            for (int i = 1; i < parts.Length; i++)
                            {
                                if (parts[i] == match)
                                {
                                    parts[i] = parts[i].Replace(match, match.ToLower());
                                }
                            }

                            sourceString = string.Join(" ", parts);
                        }
                    }
                }

                // For each listed prefix, the character right after every occurrence is
                // upper-cased in a character array built once from the text: if the title-cased
                // text is Mcdonald and the prefix is Mc, index 2 becomes D. An occurrence at the
                // very end has no following character and is skipped.
                if (args.Length == 3 && !string.IsNullOrEmpty(Convert.ToString(args[2])))
                {
                    string[] conversionParams = ToCalcString(args[2]).Split(m_PipeArray);
                    char[] source = sourceString.ToCharArray();

                    foreach (string param in conversionParams)
                    {
                        int curStart = 0;
                        charPos.Clear();
                        match = param.Trim('"');
                        if (!string.IsNullOrEmpty(match))
                        {
                            if (sourceString.Contains(match))
                            {
                                while (sourceString.IndexOf(match, curStart) >= 0)
                                {
                                    // Occurrences are searched in sourceString, which is not
                                    // updated between prefixes, so a later prefix does not see
                                    // letters raised by an earlier one; raising one character
                                    // keeps the length, so positions stay valid in the array.
                                    curStart = sourceString.IndexOf(match, curStart) + match.Length;
                                    if (curStart < source.Length)
                                    {
                                        charPos.Add(curStart);
                                    }
                                }

                                foreach (int i in charPos)
                                {
                                    source[i] = source[i].ToString().ToUpper()[0];
                                }
                            }
                        }
                    }

                    sourceString = new string(source);
                }
                returnString += sourceString;
                return returnString;
            }
            catch
            {
                m_FunctionError = "Invalid parameter(s) in ProperCase function.";
                return "";
            }
        }

        /// <summary>
        /// Returns a value based on a condition
        /// </summary>
        /// <param name="args">args</param>
        /// <param name="rawArgs">rawArgs</param>
        /// <returns>object</returns>
        private object fnIIf(object[] args, object[] rawArgs)
        {
            try
            {
                // Needs a condition, a true value and a false value; fewer than three arguments
                // set the function error.
                if (args.Length < 3)
                {
                    m_FunctionError = "Invalid parameter(s) in IIf function.";
                    return "";
                }

                // The condition is read with GeneralFunctions.ToBool from the resolved arguments,
                // not the raw ones.
                if (GeneralFunctions.ToBool(args[0]))
                {
                    // The chosen branch's resolved value is checked only for null or {NULL}, which
                    // become an empty string; otherwise the raw argument is returned, so a stack
                    // token passes on unresolved with its stored value and type, and CheckFunction
                    // splices it without storing it again.
                    object returnObject = args[1];
                    if (returnObject == null || returnObject is string && (string)returnObject == m_NullReference)
                    {
                        return string.Empty;
                    }

                    return rawArgs[1];
                }

                object returnObject2 = args[2];
                if (returnObject2 == null || returnObject2 is string && (string)returnObject2 == m_NullReference)
                {
                    return string.Empty;
                }

                return rawArgs[2];
            }
            catch
            {
                m_FunctionError = "Invalid parameter(s) in IIf function.";
                return "";
            }
        }

        /// <summary>
        /// Calculates total of values
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>number</returns>
        private decimal fnSum(object[] args)
        {
            try
            {
                // Every argument is read as text; pipe-joined lists are split into items, and
                // items that TryParseNumeric accepts are added while others are skipped, so 1|x|2
                // and 3 sum to 6. No arguments give 0.
                decimal returnValue = 0;

                for (int i = 0; i < args.Length; i++)
                {
                    string curArg = ToCalcString(args[i]);
                    if (curArg.IndexOf('|') > -1)
                    {
                        string[] values = curArg.Split(m_PipeArray);
                        foreach (string v in values)
                        {
                            decimal result;
                            if (Functions.TryParseNumeric(v, out result))
                            {
                                returnValue += result;
                            }
                        }
                    }
                    else
                    {
                        decimal result;
                        if (Functions.TryParseNumeric(curArg, out result))
                        {
                            returnValue += result;
                        }
                    }
                }

                return returnValue;
            }
            catch
            {
                m_FunctionError = "Error in Sum function.";
                return 0;
            }
        }

        /// <summary>
        /// Returns the number of arguments which are numeric types.
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>number</returns>
        private int fnCountNumber(object[] args)
        {
            try
            {
                // Counts the entries, after splitting pipe lists, that Functions.IsNumeric
                // accepts, so 1|x|2 counts as 2 and non-numeric text adds nothing.
                int returnCount = 0;
                string[] values;

                for (int i = 0; i < args.Length; i++)
                {
                    string curArg = ToCalcString(args[i]);
                    if (curArg.IndexOf('|') > -1)
                    {
                        values = curArg.Split(m_PipeArray);
                        for (int j = 0; j < values.Length; j++)
                        {
                            if (Functions.IsNumeric(values[j]))
                            {
                                returnCount += 1;
                            }
                        }
                    }
                    else
                    {
                        if (Functions.IsNumeric(curArg))
                        {
                            returnCount += 1;
                        }
                    }
                }

                return returnCount;
            }
            catch
            {
                m_FunctionError = "Error in CountNumber function.";
                return 0;
            }
        }

        /// <summary>
        /// Counts all non-null string values and any flattened with pipe delimiters.
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>number</returns>
        private int fnCount(object[] args)
        {
            try
            {
                // A string counts as one item plus one per pipe, so a|b|c counts 3 and an empty
                // string counts 1; {NULL} counts nothing, and any non-string value counts as one.
                int returnCount = 0;

                for (int i = 0; i < args.Length; i++)
                {
                    if (args[i] is string)
                    {
                        string curArg = (string) args[i];
                        if (curArg != m_NullReference)
                        {
                            returnCount++;
                            for (int j = curArg.Length - 1; j >= 0; j--)
                            {
                                if (curArg[j] == '|')
                                    returnCount++;
                            }
                        }
                    }
                    else
                    {
                        returnCount++;
                    }
                }

                return returnCount;
            }
            catch
            {
                m_FunctionError = "Error in Count function.";
                return 0;
            }
        }

        /// <summary>
        /// Fucntion to count values in flattened parameter
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>number</returns>
        private int fnCountIf(object[] args)
        {
            try
            {
                // The first argument is split on pipes and items equal to the second ignoring case
                // are counted: a|B|b with b gives 2. Fewer than two arguments throws and sets the
                // function error.
                int count = 0;
                string comparison = ToCalcString(args[1]);

                string[] values = ToCalcString(args[0]).Split(m_PipeArray);

                for (int i = 0; i < values.Length; i++)
                {
                    if (values[i].EqualsIgnoreCase(comparison))
                    {
                        count += 1;
                    }
                }

                return count;
            }
            catch
            {
                m_FunctionError = "Error in CountIf function.";
                return 0;
            }
        }

        /// <summary>
        /// Calculates average of values
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>number</returns>
        private decimal fnAverage(object[] args)
        {
            try
            {
                // The sum is divided by the count of numeric entries over the same arguments, so
                // 2|4|x averages to 3; with no numeric entry the result is 0 rather than a
                // division by zero.
                int countArguments = fnCountNumber(args);
                if (countArguments == 0)
                {
                    return 0;
                }

                return (decimal) fnSum(args) / countArguments;
            }
            catch
            {
                m_FunctionError = "Error in Average function.";
                return 0;
            }
        }

        /// <summary>
        /// Finds the minimum value from a list of passed values.
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>number</returns>
        private decimal fnMin(object[] args)
        {
            try
            {
                // decimal.MaxValue is the starting value and also the sign that no entry parsed,
                // in which case 0 is returned; otherwise the smallest parsed entry across all
                // arguments and pipe items wins.
                decimal returnValue = decimal.MaxValue;

                for (int i = 0; i < args.Length; i++)
                {
                    string curArg = ToCalcString(args[i]);
                    if (curArg.IndexOf('|') > -1)
                    {
                        string[] values = curArg.Split(m_PipeArray);
                        foreach (string v in values)
                        {
                            decimal result;
                            if (Functions.TryParseNumeric(v, out result) && (result < returnValue))
                            {
                                returnValue = result;
                            }
                        }
                    }
                    else
                    {
                        decimal result;
                        if (Functions.TryParseNumeric(curArg, out result) && (result < returnValue))
                        {
                            returnValue = result;
                        }
                    }
                }

                if (returnValue == decimal.MaxValue)
                {
                    return 0;
                }

                return returnValue;
            }
            catch
            {
                m_FunctionError = "Error in Min function.";
                return 0;
            }
        }

        /// <summary>
        /// Finds the maximum value from a list of passed values.
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>number</returns>
        private decimal fnMax(object[] args)
        {
            try
            {
                // Mirror of min starting from decimal.MinValue: -5|-2 gives -2, and arguments with
                // no numeric entry give 0.
                decimal returnValue = decimal.MinValue;

                for (int i = 0; i < args.Length; i++)
                {
                    string curArg = ToCalcString(args[i]);
                    if (curArg.IndexOf('|') > -1)
                    {
                        string[] values = curArg.Split(m_PipeArray);
                        foreach (string v in values)
                        {
                            decimal result;
                            if (Functions.TryParseNumeric(v, out result) && (result > returnValue))
                            {
                                returnValue = result;
                            }
                        }
                    }
                    else
                    {
                        decimal result;
                        if (Functions.TryParseNumeric(curArg, out result) && (result > returnValue))
                        {
                            returnValue = result;
                        }
                    }
                }

                if (returnValue == decimal.MinValue)
                {
                    return 0;
                }

                return returnValue;
            }
            catch
            {
                m_FunctionError = "Error in Max function.";
                return 0;
            }
        }

        /// <summary>
        /// Joins all non-null string values and any flattened with pipe delimiters.
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>string</returns>
        private string fnJoin(object[] args)
        {
            try
            {
                // args[0] is the separator and later arguments are values; each value's pipe list
                // is trimmed of outer pipes and split, empty items are dropped, and every item is
                // followed by the separator. With separator ; and values a|b and c the text grows
                // to a;b;c; before the last separator is removed.
                string returnString = "";

                for (int i = 1; i < args.Length; i++)
                {
                    foreach (string item in ToCalcString(args[i]).Trim(m_PipeArray).Split(m_PipeArray))
                    {
                        if (!string.IsNullOrEmpty(item))
                        {
                            returnString += item + args[0];
                        }
                    }
                }

                // The trailing separator is removed only when the text is longer than one
                // character, so no items give an empty string.
                if (returnString.Length > 1)
                {
                    returnString = returnString.Remove(returnString.Length - ToCalcString(args[0]).Length, ToCalcString(args[0]).Length);
                }

                return returnString;
            }
            catch
            {
                m_FunctionError = "Error in Join function.";
                return "0";
            }
        }

        /// <summary>
        /// Joins all non-null string values replacing the final separator with the and separator 
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>string</returns>
        private string fnJoinAnd(object[] args)
        {
            try
            {
                // args[0] is the separator, args[1] the final separator and the rest are values,
                // flattened as in join. Items are first joined with pipes, the last pipe becomes
                // the final separator and the remaining pipes become the separator: with ; and &,
                // the items a, b and c become a;b&c.
                string returnString = "";

                // Flattening Values
                for (int i = 2; i < args.Length; i++)
                {
                    foreach (string item in ToCalcString(args[i]).Trim(m_PipeArray).Split(m_PipeArray))
                    {
                        if (!string.IsNullOrEmpty(item))
                        {
                            returnString += item + "|";
                        }
                    }
                }

                if (returnString.Length > 1)
                {
                    // Drops the pipe that follows the last item; an empty result is left as it is.
                    returnString = returnString.Remove(returnString.Length - 1);
                }

                // Replacing the last comma with And.
                int startComma = returnString.LastIndexOf('|');
                // A single item has no pipe left, so it is returned without either separator.
                if (startComma != -1)
                {
                    returnString = returnString.Remove(startComma, 1);
                    returnString = returnString.Insert(startComma, ToCalcString(args[1]));
                }

                return returnString.Replace("|", ToCalcString(args[0]));
            }
            catch
            {
                m_FunctionError = "Error in JoinAnd function.";
                return "0";
            }
        }

        /// <summary>
        /// Returns true if the value contains the item (useful for flattened values)
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>return 1 or 0</returns>
        private int fnContains(object[] args)
        {
            try
            {
                // Returns 1 when any later argument, or any pipe item within one, equals the first
                // argument ignoring case; whole items are matched, so b is found in a|B but not in
                // abc.
                string searchString = ToCalcString(args[0]);

                for (int i = 1; i < args.Length; i++)
                {
                    string curArg = ToCalcString(args[i]);
                    if (curArg.IndexOf('|') > -1)
                    {
                        foreach (string item in curArg.Split(m_PipeArray))
                        {
                            if (item.EqualsIgnoreCase(searchString))
                            {
                                return 1;
                            }
                        }
                    }
                    else
                    {
                        if (curArg.EqualsIgnoreCase(searchString))
                        {
                            return 1;
                        }
                    }
                }

                return 0;
            }
            catch
            {
                m_FunctionError = "Error in Contains function.";
                return 0;
            }
        }

        /// <summary>
        /// Returns true if the first parameter has the second as a substring (ignore case)
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>return 1 or 0</returns>
        private int fnStringContains(object[] args)
        {
            try
            {
                // Unlike contains, this tests for a substring, ignoring case, with exactly two
                // arguments: Hello contains ell and gives 1.
                if (args.Length != 2)
                {
                    m_FunctionError = "Two parameters required for StringContains function.";
                    return 0;
                }

                return ToCalcString(args[0]).ContainsIgnoreCase(ToCalcString(args[1])) ? 1 : 0;
            }
            catch
            {
                m_FunctionError = "Error in StringContains function.";
                return 0;
            }
        }

        /// <summary>
        /// Return the opposite of Conains function
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>return 1 or 0</returns>
        private int fnNotContains(object[] args)
        {
            try
            {
                // Inverts contains; if contains fails it returns 0 with its error set, and the
                // inverted 1 is then replaced by an error token in CheckFunction.
                return fnContains(args) == 1 ? 0 : 1;
            }
            catch
            {
                m_FunctionError = "Error in NotContains function.";
                return 0;
            }
        }

        /// <summary>
        /// Returns true if the value starts with parameter
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>return 1 or 0</returns>
        private int fnStartsWith(object[] args)
        {
            try
            {
                // Exactly two arguments, compared ordinally ignoring case; an empty second
                // argument always matches and gives 1.
                if (args.Length != 2)
                {
                    m_FunctionError = "Invalid parameter(s) in StartsWith function.";
                    return 0;
                }

                return ToCalcString(args[0]).StartsWith(ToCalcString(args[1]), StringComparison.OrdinalIgnoreCase) ? 1 : 0;
            }
            catch
            {
                m_FunctionError = "Invalid parameter(s) in StartsWith function.";
                return 0;
            }
        }

        /// <summary>
        /// Returns true if the value ends with parameter
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>return 1 or 0</returns>
        private int fnEndsWith(object[] args)
        {
            try
            {
                // Same rules as startswith, testing the end of the text, so Hello ends with LO and
                // gives 1.
                if (args.Length != 2)
                {
                    m_FunctionError = "Invalid parameter(s) in EndsWith function.";
                    return 0;
                }

                return ToCalcString(args[0]).EndsWith(ToCalcString(args[1]), StringComparison.OrdinalIgnoreCase) ? 1 : 0;
            }
            catch
            {
                m_FunctionError = "Invalid parameter(s) in EndsWith function.";
                return 0;
            }
        }

        /// <summary>
        /// Returns new string with empty characters at start and end removed
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>String</returns>
        private string fnTrim(object[] args)
        {
            try
            {
                // Exactly one argument; whitespace is removed from both ends of its text form.
                if (args.Length != 1)
                {
                    m_FunctionError = "Invalid parameter(s) in Trim function.";
                    return "";
                }

                return ToCalcString(args[0]).Trim();
            }
            catch
            {
                m_FunctionError = "Invalid parameter(s) in Trim function.";
                return "";
            }
        }

        /// <summary>
        /// Returns length of the string.
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>integer</returns>
        private int fnLen(object[] args)
        {
            try
            {
                // Returns the length of the text form, so abc gives 3 and a DateTime counts the
                // characters ToCalcString produces for it; null and {NULL} give 0.
                if (args.Length != 1)
                {
                    m_FunctionError = "Invalid parameter(s) in Length function.";
                    return 0;
                }

                if (args[0] == null || args[0].ToString() == m_NullReference)
                {
                    return 0;
                }

                return ToCalcString(args[0]).Length;
            }
            catch
            {
                m_FunctionError = "Invalid parameter(s) in Length function.";
                return 0;
            }
        }

        /// <summary>
        /// Converts the passed UTC value to the local timezone
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>return the datetime in local timezone</returns>
        private object fnUtcToLocal(object[] args)
        {
            try
            {
                // Exactly one non-{NULL} date, converted by DateHelper from UTC into
                // LocalTimezone; every failure sets the function error, so the empty string
                // returned on failure is replaced by an error token.
                if (args.Length != 1)
                {
                    m_FunctionError = "Invalid parameter(s) in UtcToLocal function.";
                    return "";
                }

                if (args[0] is string && (string)args[0] == m_NullReference)
                {
                    m_FunctionError = "Invalid first parameter in UtcToLocal function.";
                    return "";
                }

                return DateHelper.UtcToTimezone(Convert.ToDateTime(args[0]), LocalTimezone);
            }
            catch
            {
                m_FunctionError = "Invalid parameter(s) in UtcToLocal function.";
                return "";
            }
        }

        /// <summary>
        /// Converts the passed local value to UTC equivalent
        /// </summary>
        /// <param name="args">args</param>
        /// <returns>return the datetime in UTC timezone</returns>
        private object fnLocalToUtc(object[] args)
        {
            try
            {
                // Reverse of utctolocal: the date is read as a time in LocalTimezone and
                // DateHelper converts it to UTC, with the same error rules.
                if (args.Length != 1)
                {
                    m_FunctionError = "Invalid parameter(s) in LocalToUtc function.";
                    return "";
                }

                if (args[0] is string && (string)args[0] == m_NullReference)
                {
                    m_FunctionError = "Invalid first parameter in LocalToUtc function.";
                    return "";
                }

                return DateHelper.TimezoneToUtc(Convert.ToDateTime(args[0]), LocalTimezone);
            }
            catch
            {
                m_FunctionError = "Invalid parameter(s) in LocalToUtc function.";
                return "";
            }
        }

        /// <summary>
        /// Text form used by the string functions and comparisons: null becomes empty, strings pass
        /// through, and other values use ToString in the current culture, except DateTime; any
        /// exception also gives an empty string.
        /// </summary>
        internal string ToCalcString(object value)
        {
            try
            {
                if (value == null)
                {
                    return "";
                }

                if (value is string)
                {
                    return (string)value;
                }

                if (value is DateTime)
                {
                    DateTime dtValue = (DateTime)value;
                    // A DateTime at midnight becomes year-month-day with no zero padding, so month
                    // 3 prints as 3; any other time also gets the time in the current culture's
                    // long time pattern.
                    if (dtValue == dtValue.Date)
                    {
                        return dtValue.Year + "-" + dtValue.Month + "-" + dtValue.Day;
                    }
                    else
                    {
                        return dtValue.Year + "-" + dtValue.Month + "-" + dtValue.Day + " " + dtValue.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.LongTimePattern);
                    }
                }

                return value.ToString();
            }
            catch
            {
                return "";
            }
        }

        /// <summary>
        /// Today as the date part of the current time in LocalTimezone; fnToday and the failure
        /// value of fnDateAdd come from here.
        /// </summary>
        private DateTime GetToday()
        {
            return DateHelper.UtcNowToTimezone(LocalTimezone).Date;
        }

        /// <summary>
        /// Current time shifted from UTC into LocalTimezone, with the time of day kept.
        /// </summary>
        private DateTime GetNow()
        {
            return DateHelper.UtcNowToTimezone(LocalTimezone);
        }

        /// <summary>
        /// Get the number of business days between two dates
        /// </summary>
        /// <param name="firstDay">First Day</param>
        /// <param name="lastDay">Last day</param>
        /// <returns>Number of days</returns>
        private int BusinessDaysUntil(DateTime firstDay, DateTime lastDay)
        {
            // Counts Monday-to-Friday days after the first date up to and including the last, with
            // times dropped: Monday to Friday of one week gives 4, and a Friday to the next Monday
            // gives 1. A reversed pair is swapped, counted forward and negated at the end.
            firstDay = firstDay.Date;
            lastDay = lastDay.Date;

            TimeSpan span = lastDay - firstDay;
            int businessDays = span.Days;
            bool isNegative = businessDays < 0;

            if (isNegative)
            {
                businessDays = Math.Abs(businessDays);
                DateTime temp = firstDay;
                firstDay = lastDay;
                lastDay = temp;
            }
            // Saturday to Sunday is one calendar day with no weekday; without this case the
            // remainder rule below would subtract 2 and return -1.
            if (businessDays == 1)
            {
                if (firstDay.DayOfWeek == DayOfWeek.Saturday || firstDay.DayOfWeek == DayOfWeek.Sunday)
                {
                    if (lastDay.DayOfWeek == DayOfWeek.Saturday || lastDay.DayOfWeek == DayOfWeek.Sunday)
                    {
                        return 0;
                    }
                }
            }

            // Each whole week holds five weekdays, so two days per full week are subtracted at the
            // end: Monday to the next Monday is 7 days, one full week, and gives 5.
            int fullWeekCount = businessDays / 7;

            // Leftover days are checked for a crossed weekend. With Sunday mapped to 7 the week
            // runs Monday 1 to Sunday 7, and a last day earlier in the week than the first gets 7
            // added, so Friday 5 to Monday 1 becomes 5 to 8.
            if (businessDays > fullWeekCount * 7)
            {
                int firstDayOfWeek = firstDay.DayOfWeek == DayOfWeek.Sunday ? // Because exact value is required
                    7 : (int)firstDay.DayOfWeek;
                int lastDayOfWeek = lastDay.DayOfWeek == DayOfWeek.Sunday ?
                    7 : (int)lastDay.DayOfWeek;

                if (lastDayOfWeek < firstDayOfWeek)
                    lastDayOfWeek += 7;

                // Starting Monday to Saturday, reaching day 7 or beyond means a Saturday and a
                // Sunday fell in the span and costs 2, while reaching only day 6 costs 1; a start
                // on Sunday costs 1.
                if (firstDayOfWeek <= 6)
                {
                    if (lastDayOfWeek >= 7)
                        businessDays -= 2;
                    else if (lastDayOfWeek >= 6)
                        businessDays -= 1;
                }
                else if (firstDayOfWeek <= 7 && lastDayOfWeek >= 7)
                    businessDays -= 1;
            }

            businessDays -= fullWeekCount + fullWeekCount;

            if (isNegative)
                businessDays *= -1;

            return businessDays;
        }

        /// <summary>
        /// The number between {s and } indexes m_VariableStack: for {s12}, FastStringToInt reads
        /// two characters from index 2. Any failure, such as a number with no entry or text of
        /// another shape, lands in the catch.
        /// </summary>
        private StackValue GetStackValue(string stackIndex)
        {
            try
            {
                // Strip out the {s and } and convert to an integer
                return m_VariableStack[Functions.FastStringToInt(stackIndex, 2, stackIndex.Length - 3)];
            }
            catch
            {
                // Invalid index return it as it is.
                return new StackValue { Value = stackIndex };
            }
        }
    }
}
