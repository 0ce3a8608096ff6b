/*
 * Converts loosely typed values such as strings, booleans and numbers to a bool, and falls back to
 * false for anything unrecognised or for any exception.
 */
using Cybevex;
using Cybevex.Common;
using System;
using Cybevex.Common.Extensions;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Provides general functions
    /// </summary>
    public class GeneralFunctions
    {
        public static bool ToBool(object inputValue)
        {
            try
            {
                if (inputValue is string)
                {
                    string inputString = (string)inputValue;
                    if (inputString == "True" || inputString == "1") return true;
                    if (inputString == "False" || inputString == "0") return false;

                    // After the exact matches fail, surrounding spaces are trimmed and
                    // true/t/yes/y or false/f/no/n are matched ignoring case, so " Yes " gives
                    // true.
                    inputString = inputString.Trim();
                    if (inputString.EqualsIgnoreCase("true") || inputString.EqualsIgnoreCase("t") || inputString.EqualsIgnoreCase("yes") || inputString.EqualsIgnoreCase("y")) return true;
                    if (inputString.EqualsIgnoreCase("false") || inputString.EqualsIgnoreCase("f") || inputString.EqualsIgnoreCase("no") || inputString.EqualsIgnoreCase("n")) return false;
                }

                if (inputValue is bool) return (Boolean)inputValue;

                if (Functions.IsNumeric(inputValue))
                {
                    // Non-zero numbers give true. Convert.ToInt32 rounds, so 0.4 becomes 0 and
                    // gives false, while 2.7 becomes 3 and gives true.
                    if (Convert.ToInt32(inputValue) == 0)
                        return false;
                    else
                        return true;
                }
            }
            catch 
            {
                // We don't really care that it didn't work - return a default False value
                return false;
            }

            return false;
        }
    }
}
