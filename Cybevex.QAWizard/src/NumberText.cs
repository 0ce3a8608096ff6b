/*
 * Spells a number out in words, optionally as a currency amount with names for the main unit and
 * the hundredth unit, using localized resource strings. The private four-argument NumberAsText
 * does the work. It validates the input and converts it to decimal, then splits it into a sign, an
 * Int64 whole part and a fraction. The whole part goes to IntegerPartEs under a Spanish UI
 * culture, and otherwise to IntegerPart, which is built on HundredsTensUnits. A plain fraction is
 * spelled digit by digit by DecimalToText; a currency fraction goes to FractionalToText, which
 * scales it to hundredths and calls NumberAsText again. The word table and currency names are
 * rebuilt on every call, and the class keeps no state between calls.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Cybevex.Common;

namespace Cybevex.QAWizard
{
    static class NumberText
    {
        /// <summary>
        /// Keys into the dictionary from BuildCurrencyDictionary. NumberAsText picks a main form by
        /// the whole value, and FractionalToText picks a fractional form by whether the fraction is
        /// exactly 0.01.
        /// </summary>
        enum CurrencyPart
        {
            MainSingluar,
            MainPlural,
            FractionalSingluar,
            FractionalPlural
        };

        /// <summary>
        /// Plain number with no currency. For example, 3.5 comes back as the whole-part words
        /// followed by the Point word and the fraction digits.
        /// </summary>
        public static String NumberAsText(object numberIn)
        {
            return NumberAsText(numberIn, null, false);
        }

        /// <summary>
        /// A null or whitespace currency gives plain number words. Any other value must be a code
        /// known to BuildCurrencyDictionary, or the InvalidCurrencyCode string comes back instead.
        /// includeZeros only matters with a currency: it keeps a zero whole part and forces a
        /// fractional phrase even when the fraction is zero.
        /// </summary>
        public static String NumberAsText(object numberIn, String currency, bool includeZeros = false)
        {
            return NumberAsText(numberIn, currency, includeZeros, false);
        }

        /// <summary>
        /// Worker behind both public overloads and behind the recursive call from FractionalToText.
        /// forCurrency becomes true when a valid currency was given, or when this is called for a
        /// cents amount. It only changes Spanish output, through IntegerPartEs stripOForUno and the
        /// DecimalToText special case for one.
        /// </summary>
        private static String NumberAsText(object numberIn, String currency, bool includeZeros, bool forCurrency)
        {
            Int64 wholeValue = 0;
            Decimal value = 0;
            Decimal decimalPart = 0;
            string sign = null;
            var rawText = "";

            // An empty dictionary means either that no currency was given or that the code is
            // unrecognized. The checks below tell the two apart by looking at the currency
            // argument itself.
            var currencyText = BuildCurrencyDictionary(currency);
            // A code is also rejected when it is not exactly three characters or differs in letter
            // case, because BuildCurrencyDictionary returns an empty dictionary for both.
            if (!String.IsNullOrWhiteSpace(currency) && currencyText.Count == 0)
                //We don't support this currency - return
                return Cybevex.QAWizard.Resources.Strings.InvalidCurrencyCode;
            else if (!String.IsNullOrWhiteSpace(currency) && currencyText.Count > 0)
                forCurrency = true;

            // Rebuilt on every call. IntegerPart, HundredsTensUnits and DecimalToText index this
            // table; IntegerPartEs does not use it.
            string[] numberText = BuildNumberArray();

            //First we get the value into our test variable

                if (!Functions.IsNumeric(numberIn.ToString().Trim())) 
                {
                    // numberIn.ToString() runs before this check, so a null numberIn throws
                    // NullReferenceException instead of reaching this message.
                    return "Error - Number improperly formed";
                }

                // Boxed numeric types convert straight to decimal and skip parsing their
                // culture-formatted text. Anything else, such as a string, is parsed with
                // Decimal.TryParse under the current culture. Convert.ToDecimal throws
                // OverflowException for a double or float that decimal cannot hold.
                if (numberIn is Decimal || numberIn is byte || numberIn is short || numberIn is int ||
                    numberIn is Int64 || numberIn is float || numberIn is float || numberIn is double)
                {
                    value = Convert.ToDecimal(numberIn);
                }
                else if (!Decimal.TryParse(numberIn.ToString().Trim(), out value))
                {
                    // Reached when the text passed the numeric test but Decimal.TryParse under the
                    // current culture still fails.
                    return "Error - Number improperly formed";
                }
            
            //Disassemble the incoming value

                if (value >= 0)
                    wholeValue = (Int64)(Decimal.Floor(value));
                else
                    wholeValue = (Int64)(Decimal.Ceiling(value));

                // Floor for non-negative values and Ceiling for negative ones both truncate toward
                // zero, so the fraction keeps the input's sign. For example, -3.75 gives
                // wholeValue -3 and decimalPart -0.75, and 3.50 gives 3 and 0.50, keeping the
                // two-digit scale. The Int64 casts throw OverflowException when the whole part is
                // outside the Int64 range.
                decimalPart = value - wholeValue;

            //Add the word "Minus" to the incomming value if needed and make sure we are using plus numbers

                if (wholeValue < 0)
                {
                    // Both parts are made positive so the renderers below only ever see
                    // non-negative values. For example, -3.75 becomes the Minus sign, 3 and 0.75.
                    sign = Cybevex.QAWizard.Resources.Strings.Minus + " ";
                    wholeValue *= -1;
                    decimalPart *= -1;
                }
                else if (value < 0)
                {
                    // A value between -1 and 0 has a zero whole part, so only the fraction needs
                    // its sign flipped. For example, -0.25 becomes the Minus sign, 0 and 0.25.
                    sign = Cybevex.QAWizard.Resources.Strings.Minus + " ";
                    decimalPart *= -1;
                }

            //Process the IntegerPart

            string langCode = System.Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName;
            // Spanish wording follows its own rules, so it skips the index table. IntegerPartEs
            // returns no trailing space, which is why one is added here. Passing forCurrency lets
            // a whole part of one use the OneNoO form before a currency name.
            if (langCode.Equals("es", StringComparison.OrdinalIgnoreCase))
            {
                if (forCurrency)
                    rawText = IntegerPartEs(wholeValue, true) + " ";
                else
                    rawText = IntegerPartEs(wholeValue, false) + " ";
            }
            else
            {
                // Every other language uses the grouping in IntegerPart, whose text already ends
                // in a space. Tens and units get a hyphen only when the UI language is English, so
                // 47 becomes Forty-Seven rather than Forty Seven.
                rawText = IntegerPart(numberText, wholeValue, langCode.Equals("en", StringComparison.OrdinalIgnoreCase));
            }

            // In currency mode the main unit name follows the whole-part words.
            if (currencyText.Count > 0)
            {
                // Without includeZeros, a zero whole part is kept only when the whole amount is
                // zero. For example, 0 USD gives the Zero word plus DollarPlural, but 0.25 USD
                // drops the whole-part text so the output starts with the cents phrase.
                if (wholeValue == 0 && !includeZeros)
                {
                    //Zero
                    if (decimalPart == 0)
                        rawText += currencyText[CurrencyPart.MainPlural] + " ";
                    else
                        rawText = string.Empty;
                }
                else if (wholeValue == 1)
                {
                    rawText += currencyText[CurrencyPart.MainSingluar] + " ";
                }
                else
                {
                    // The plural covers every whole value above one, and zero when includeZeros is
                    // set.
                    rawText += currencyText[CurrencyPart.MainPlural] + " ";
                }
            }

            //Process the decimal point
            if (decimalPart != 0 && currencyText.Count == 0)
                rawText += DecimalToText(numberText, decimalPart, forCurrency);
            else if (currencyText.Count > 0 && (decimalPart != 0 || includeZeros))
                rawText += FractionalToText(decimalPart, wholeValue, currencyText, includeZeros);

            //Add the word "Minus" to the result
            rawText = sign + rawText;

            // Drops a single trailing And word together with its surrounding spaces, compared
            // case-insensitively, so the result does not end on a dangling separator.
            if (rawText.EndsWith(" " + Cybevex.QAWizard.Resources.Strings.And + " ", StringComparison.OrdinalIgnoreCase))
                rawText = rawText.Substring(0, rawText.Length - (" " + Cybevex.QAWizard.Resources.Strings.And + " ").Length);

            // The result is not trimmed. A plain 5 in English comes back as the Five word followed
            // by the space HundredsTensUnits adds.
            return rawText;
        }

        /// <summary>
        /// Builds the hundredths phrase for currency mode. It scales the fraction by 100 and
        /// removes trailing zero decimals left by the decimal's scale. It then spells the amount
        /// through a recursive NumberAsText call with no currency and appends the fractional unit
        /// name. decimalPart arrives non-negative and below 1, so the scaled amount is under 100.
        /// </summary>
        private static string FractionalToText(decimal decimalPart, long wholeValue, Dictionary<CurrencyPart, string> currencyText, bool includeZeros)
        {
            var rawText = string.Empty;

            // Decimal multiplication adds the operands' scales, so 0.755 times 100 gives 75.500.
            // Without the trimming loop, the recursive call would spell the fraction as Point Five
            // Zero Zero instead of Point Five.
            Decimal localAmount = decimalPart * 100;
            // ToString uses the current culture, so the separator may be a comma. The checks below
            // pick whichever separator appears.
            string tempPart = localAmount.ToString();
            var amountFormatLength = 0;
            var separator = ".";
            if (tempPart.Contains(","))
                separator = ",";
            // amountFormatLength counts the digits after the separator, for example 3 for 75.500,
            // and limits how many zeros the loop may remove. A whole amount such as 0 has no
            // separator, so the loop is skipped.
            if (tempPart.Contains(separator))
                amountFormatLength =
                    tempPart.Substring(tempPart.IndexOf(separator, StringComparison.OrdinalIgnoreCase)).Length - 1;

            //Trim back any trailing zeroes that don't mean anything
            for (int index = 0; index < amountFormatLength; index++)
            {
                string leftChar = "0".Substring(0, 1);
                string rightChar = tempPart.Substring(tempPart.Length - 1, 1);
                // Compares the character 0 with the last character of the current text. The loop
                // stops at the first non-zero digit, so 75.500 loses two zeros and 75.05 loses
                // none.
                if (string.Compare(leftChar, 0, tempPart, tempPart.Length - 1, 1) == 0)
                {
                    // Rounding to one fewer decimal place drops exactly one trailing zero without
                    // changing the value, so 75.500 becomes 75.50 and then 75.5.
                    localAmount = Math.Round(localAmount, amountFormatLength - (index + 1));     //Trim the trailing zero
                    tempPart = localAmount.ToString();
                }
                else
                    break;
            }

            // The joining And word is added only when a main-unit phrase comes before it, which
            // means a non-zero whole part or one forced by includeZeros.
            if (wholeValue != 0 || includeZeros)
                rawText = rawText + Cybevex.QAWizard.Resources.Strings.And + " ";

            // forCurrency true keeps the Spanish one-form used for amounts. An amount finer than a
            // hundredth, such as 75.5, is spelled with the Point word and its digits.
            rawText = rawText + NumberAsText(localAmount, null, false, forCurrency: true);

            if (currencyText.Count > 0)
            {
                // Exactly one hundredth takes the singular unit. The double 0.01 converts to the
                // decimal 0.01, and decimal equality ignores scale, so 0.010 also matches.
                if (Math.Abs(decimalPart) == new decimal(0.01))
                    rawText = rawText + currencyText[CurrencyPart.FractionalSingluar];
                else
                {
                    // The singular branch relies on the number words already ending in a space.
                    // This guard adds a space only when the recursive result lacks one.
                    if (!rawText.EndsWith(" "))
                        rawText = rawText + " ";
                    rawText = rawText + currencyText[CurrencyPart.FractionalPlural];
                }
            }
            return rawText;
        }

        /// <summary>
        /// Spells a non-negative whole number using short-scale groups. It takes off quadrillions,
        /// trillions, billions, millions and thousands in turn, spells each group count with
        /// HundredsTensUnits, subtracts it, and finally spells the remainder below 1000. For
        /// example, 1234567 gives One Million, then Two Hundred And Thirty-Four Thousand, then Five
        /// Hundred And Sixty-Seven.
        /// </summary>
        private static string IntegerPart(string[] numberText, long wholeValue, bool doHyphenation)
        {
            string rawText = "";
            long Value = 0;
            bool useAnd = false;

            //First do the zero test
            if (wholeValue == 0)
                rawText = Cybevex.QAWizard.Resources.Strings.Zero + " ";

            //Quadrillion
            if (wholeValue > Math.Pow(1000, 5) - 1)
            {
                //Extract times quadrillions
                Value = wholeValue / ((long)(Math.Pow(1000, 5)));
                // Group counts are spelled without a leading And. rawText is still empty at this
                // point, because the Zero text is set only when wholeValue is 0.
                rawText = HundredsTensUnits(numberText, Value, false, doHyphenation) + Cybevex.QAWizard.Resources.Strings.Quadrillion + " ";
                //Remove times quadrillions
                wholeValue -= (Value * ((long)(Math.Pow(1000, 5))));
                useAnd = true;
            }

            //Trillion
            if (wholeValue > Math.Pow(1000, 4) - 1)
            {
                //Extract times trillions
                Value = wholeValue / ((long)(Math.Pow(1000, 4)));
                rawText = rawText + HundredsTensUnits(numberText, Value, false, doHyphenation) + Cybevex.QAWizard.Resources.Strings.Trillion + " ";
                //Remove times trillions
                wholeValue -= (Value * ((long)(Math.Pow(1000, 4))));
                useAnd = true;
            }

            //Billion
            if (wholeValue > Math.Pow(1000, 3) - 1)
            {
                //Extract times billions
                Value = wholeValue / ((long)(Math.Pow(1000, 3)));
                rawText = rawText + HundredsTensUnits(numberText, Value, false, doHyphenation) + Cybevex.QAWizard.Resources.Strings.Billion + " ";
                //Remove times billions
                wholeValue -= (Value * ((long)(Math.Pow(1000, 3))));
                useAnd = true;
            }

            //Million
            if (wholeValue > 999999)
            {
                //Extract times millions
                Value = wholeValue / 1000000;
                rawText = rawText + HundredsTensUnits(numberText, Value, false, doHyphenation) + Cybevex.QAWizard.Resources.Strings.Million + " ";
                //Remove times millions
                wholeValue -= (Value * 1000000);
                useAnd = true;
            }

            //Thousand
            if (wholeValue > 999)
            {
                //Extract times thousands
                Value = wholeValue / 1000;
                rawText = rawText + HundredsTensUnits(numberText, Value, false, doHyphenation) + Cybevex.QAWizard.Resources.Strings.Thousand + " ";
                //Remove times thousands
                wholeValue -= Value * 1000;
                // After any group, a remainder below 100 gets a leading And, so 1005 reads One
                // Thousand And Five. A remainder of 100 or more puts its And after the hundreds
                // instead, as in One Thousand Two Hundred And Five.
                useAnd = true;
            }

            //Hundreds Tens and Units
            if (wholeValue > 0)
                rawText += HundredsTensUnits(numberText, wholeValue, useAnd, doHyphenation);

            // A zero input returns the Zero word plus a space, and every branch leaves a trailing
            // space.
            return rawText;
        }

        #region Number Text Helpers

        /// <summary>
        /// The entry at index n is the word for n up to 20. A tens digit t from 2 to 9 maps to
        /// index t + 18, so indexes 21 to 27 hold Thirty to Ninety and index 20 holds Twenty.
        /// </summary>
        private static string[] BuildNumberArray()
        {
            string[] output = new string[]
            {
                Cybevex.QAWizard.Resources.Strings.Zero,
                Cybevex.QAWizard.Resources.Strings.One,
                Cybevex.QAWizard.Resources.Strings.Two,
                Cybevex.QAWizard.Resources.Strings.Three,
                Cybevex.QAWizard.Resources.Strings.Four,
                Cybevex.QAWizard.Resources.Strings.Five,
                Cybevex.QAWizard.Resources.Strings.Six,
                Cybevex.QAWizard.Resources.Strings.Seven,
                Cybevex.QAWizard.Resources.Strings.Eight,
                Cybevex.QAWizard.Resources.Strings.Nine,
                Cybevex.QAWizard.Resources.Strings.Ten,
                Cybevex.QAWizard.Resources.Strings.Eleven,
                Cybevex.QAWizard.Resources.Strings.Twelve,
                Cybevex.QAWizard.Resources.Strings.Thirteen,
                Cybevex.QAWizard.Resources.Strings.Fourteen,
                Cybevex.QAWizard.Resources.Strings.Fifteen,
                Cybevex.QAWizard.Resources.Strings.Sixteen,
                Cybevex.QAWizard.Resources.Strings.Seventeen,
                Cybevex.QAWizard.Resources.Strings.Eighteen,
                Cybevex.QAWizard.Resources.Strings.Nineteen,
                Cybevex.QAWizard.Resources.Strings.Twenty,
                Cybevex.QAWizard.Resources.Strings.Thirty,
                Cybevex.QAWizard.Resources.Strings.Forty,
                Cybevex.QAWizard.Resources.Strings.Fifty,
                Cybevex.QAWizard.Resources.Strings.Sixty,
                Cybevex.QAWizard.Resources.Strings.Seventy,
                Cybevex.QAWizard.Resources.Strings.Eighty,
                Cybevex.QAWizard.Resources.Strings.Ninety
            };
            return output;
        }

        /// <summary>
        /// Maps a three-letter code to the four unit names. Blank codes, codes of the wrong length
        /// and unlisted codes all give an empty dictionary, which NumberAsText treats as an invalid
        /// currency. Lower-case codes count as unlisted, because switch matching on strings is
        /// ordinal. The first switch sets the main unit for each recognised code, plus the
        /// fractional unit when it belongs to that whole group.
        /// </summary>
        private static Dictionary<CurrencyPart, string> BuildCurrencyDictionary(String currency)
        {
            Dictionary<CurrencyPart, String> output = new Dictionary<CurrencyPart, String>();

            if (String.IsNullOrWhiteSpace(currency) || currency.Length != 3) return output;

            // Every recognised code ends up with all four parts, which NumberAsText and
            // FractionalToText index directly. Dictionary.Add throws on a duplicate key, so a code
            // must not receive fractional names from both switches.
            switch (currency)
            {
                case "THB":
                    output.Add(CurrencyPart.MainSingluar, Cybevex.QAWizard.Resources.Strings.Baht);
                    output.Add(CurrencyPart.MainPlural, Cybevex.QAWizard.Resources.Strings.BahtPlural);
                    output.Add(CurrencyPart.FractionalSingluar, Cybevex.QAWizard.Resources.Strings.Satang);
                    output.Add(CurrencyPart.FractionalPlural, Cybevex.QAWizard.Resources.Strings.SatangPlural);
                    break;
                case "VEF":
                    output.Add(CurrencyPart.MainSingluar, Cybevex.QAWizard.Resources.Strings.Bolivar);
                    output.Add(CurrencyPart.MainPlural, Cybevex.QAWizard.Resources.Strings.BolivarPlural);
                    output.Add(CurrencyPart.FractionalSingluar, Cybevex.QAWizard.Resources.Strings.Centimo);
                    output.Add(CurrencyPart.FractionalPlural, Cybevex.QAWizard.Resources.Strings.CentimoPlural);
                    break;
                case "USD":
                case "AUD":
                case "CAD":
                case "SGD":
                case "BBD":
                case "BMD":
                case "BND":
                case "BSN":
                case "BSD":
                case "BZD":
                case "FJD":
                case "GYD":
                case "HKD":
                case "JMD":
                case "KYD":
                case "LRD":
                case "NAD":
                case "NZD":
                case "SBD":
                case "SRD":
                case "TTD":
                case "TVD":
                case "TWD":
                case "XCD":
                case "ZWD":
                    output.Add(CurrencyPart.MainSingluar, Cybevex.QAWizard.Resources.Strings.Dollar);
                    output.Add(CurrencyPart.MainPlural, Cybevex.QAWizard.Resources.Strings.DollarPlural);
                    output.Add(CurrencyPart.FractionalSingluar, Cybevex.QAWizard.Resources.Strings.Cent);
                    output.Add(CurrencyPart.FractionalPlural, Cybevex.QAWizard.Resources.Strings.CentPlural);
                    break;
                case "VND":
                    output.Add(CurrencyPart.MainSingluar, Cybevex.QAWizard.Resources.Strings.Dong);
                    output.Add(CurrencyPart.MainPlural, Cybevex.QAWizard.Resources.Strings.DongPlural);
                    output.Add(CurrencyPart.FractionalSingluar, Cybevex.QAWizard.Resources.Strings.Xu);
                    output.Add(CurrencyPart.FractionalPlural, Cybevex.QAWizard.Resources.Strings.XuPlural);
                    break;
                case "EUR":
                    output.Add(CurrencyPart.MainSingluar, Cybevex.QAWizard.Resources.Strings.Euro);
                    output.Add(CurrencyPart.MainPlural, Cybevex.QAWizard.Resources.Strings.EuroPlural);
                    output.Add(CurrencyPart.FractionalSingluar, Cybevex.QAWizard.Resources.Strings.EuroCent);
                    output.Add(CurrencyPart.FractionalPlural, Cybevex.QAWizard.Resources.Strings.EuroCentPlural);
                    break;
                case "CHF":
                case "XPF":
                case "XOF":
                case "XAF":
                case "RWF":
                case "KMF":
                case "GNF":
                case "DJF":
                case "CDF":
                case "BIF":
                    output.Add(CurrencyPart.MainSingluar, Cybevex.QAWizard.Resources.Strings.Franc);
                    output.Add(CurrencyPart.MainPlural, Cybevex.QAWizard.Resources.Strings.FrancPlural);
                    output.Add(CurrencyPart.FractionalSingluar, Cybevex.QAWizard.Resources.Strings.Centime);
                    output.Add(CurrencyPart.FractionalPlural, Cybevex.QAWizard.Resources.Strings.CentimePlural);
                    break;
                case "SEK":
                    output.Add(CurrencyPart.MainSingluar, Cybevex.QAWizard.Resources.Strings.Krona);
                    output.Add(CurrencyPart.MainPlural, Cybevex.QAWizard.Resources.Strings.KronaPlural);
                    output.Add(CurrencyPart.FractionalSingluar, Cybevex.QAWizard.Resources.Strings.SwedishOre);
                    output.Add(CurrencyPart.FractionalPlural, Cybevex.QAWizard.Resources.Strings.SwedishOrePlural);
                    break;
                case "NOK":
                case "DKK":
                    output.Add(CurrencyPart.MainSingluar, Cybevex.QAWizard.Resources.Strings.Krone);
                    output.Add(CurrencyPart.MainPlural, Cybevex.QAWizard.Resources.Strings.KronePlural);
                    output.Add(CurrencyPart.FractionalSingluar, Cybevex.QAWizard.Resources.Strings.DanishOre);
                    output.Add(CurrencyPart.FractionalPlural, Cybevex.QAWizard.Resources.Strings.DanishOrePlural);
                    break;
                case "ARS":
                case "CLP":
                case "COP":
                case "CUC":
                case "CUP":
                case "DOP":
                case "MXN":
                case "UYU":
                case "PHP":
                    output.Add(CurrencyPart.MainSingluar, Cybevex.QAWizard.Resources.Strings.Peso);
                    output.Add(CurrencyPart.MainPlural, Cybevex.QAWizard.Resources.Strings.PesoPlural);
                    break;
                case "EGP":
                case "SDG":
                case "LBP":
                case "SYP":
                    output.Add(CurrencyPart.MainSingluar, Cybevex.QAWizard.Resources.Strings.Pound);
                    output.Add(CurrencyPart.MainPlural, Cybevex.QAWizard.Resources.Strings.PoundPlural);
                    output.Add(CurrencyPart.FractionalSingluar, Cybevex.QAWizard.Resources.Strings.Piastre);
                    output.Add(CurrencyPart.FractionalPlural, Cybevex.QAWizard.Resources.Strings.PiastrePlural);
                    break;
                case "GBP":
                case "FKP":
                case "GGP":
                case "GIP":
                case "IMP":
                case "JEP":
                case "SHP":
                    output.Add(CurrencyPart.MainSingluar, Cybevex.QAWizard.Resources.Strings.Pound);
                    output.Add(CurrencyPart.MainPlural, Cybevex.QAWizard.Resources.Strings.PoundPlural);
                    output.Add(CurrencyPart.FractionalSingluar, Cybevex.QAWizard.Resources.Strings.Penny);
                    output.Add(CurrencyPart.FractionalPlural, Cybevex.QAWizard.Resources.Strings.PennyPlural);
                    break;
                case "ZAR":
                    output.Add(CurrencyPart.MainSingluar, Cybevex.QAWizard.Resources.Strings.Rand);
                    output.Add(CurrencyPart.MainPlural, Cybevex.QAWizard.Resources.Strings.RandPlural);
                    break;
                case "BRL":
                    output.Add(CurrencyPart.MainSingluar, Cybevex.QAWizard.Resources.Strings.Real);
                    output.Add(CurrencyPart.MainPlural, Cybevex.QAWizard.Resources.Strings.RealPlural);
                    break;
                case "MYR":
                    output.Add(CurrencyPart.MainSingluar, Cybevex.QAWizard.Resources.Strings.Ringgit);
                    output.Add(CurrencyPart.MainPlural, Cybevex.QAWizard.Resources.Strings.RinggitPlural);
                    break;
                case "SAR":
                    output.Add(CurrencyPart.MainSingluar, Cybevex.QAWizard.Resources.Strings.Riyal);
                    output.Add(CurrencyPart.MainPlural, Cybevex.QAWizard.Resources.Strings.RiyalPlural);
                    output.Add(CurrencyPart.FractionalSingluar, Cybevex.QAWizard.Resources.Strings.Halalah);
                    output.Add(CurrencyPart.FractionalPlural, Cybevex.QAWizard.Resources.Strings.HalalahPlural);
                    break;
                case "RUB":
                    output.Add(CurrencyPart.MainSingluar, Cybevex.QAWizard.Resources.Strings.Ruble);
                    output.Add(CurrencyPart.MainPlural, Cybevex.QAWizard.Resources.Strings.RublePlural);
                    output.Add(CurrencyPart.FractionalSingluar, Cybevex.QAWizard.Resources.Strings.Kopek);
                    output.Add(CurrencyPart.FractionalPlural, Cybevex.QAWizard.Resources.Strings.KopekPlural);
                    break;
                case "BYN":
                    output.Add(CurrencyPart.MainSingluar, Cybevex.QAWizard.Resources.Strings.Ruble);
                    output.Add(CurrencyPart.MainPlural, Cybevex.QAWizard.Resources.Strings.RublePlural);
                    output.Add(CurrencyPart.FractionalSingluar, Cybevex.QAWizard.Resources.Strings.Kapeyka);
                    output.Add(CurrencyPart.FractionalPlural, Cybevex.QAWizard.Resources.Strings.KapeykaPlural);
                    break;
                case "INR":
                case "PKR":
                case "LKR":
                case "MUR":
                case "SCR":
                case "NPR":
                    output.Add(CurrencyPart.MainSingluar, Cybevex.QAWizard.Resources.Strings.Rupee);
                    output.Add(CurrencyPart.MainPlural, Cybevex.QAWizard.Resources.Strings.RupeePlural);
                    break;
                case "IDR":
                    output.Add(CurrencyPart.MainSingluar, Cybevex.QAWizard.Resources.Strings.Rupiah);
                    output.Add(CurrencyPart.MainPlural, Cybevex.QAWizard.Resources.Strings.RupiahPlural);
                    break;
                case "KPW":
                    output.Add(CurrencyPart.MainSingluar, Cybevex.QAWizard.Resources.Strings.Won);
                    output.Add(CurrencyPart.MainPlural, Cybevex.QAWizard.Resources.Strings.WonPlural);
                    output.Add(CurrencyPart.FractionalSingluar, Cybevex.QAWizard.Resources.Strings.Chon);
                    output.Add(CurrencyPart.FractionalPlural, Cybevex.QAWizard.Resources.Strings.ChonPlural);
                    break;
                case "KRW":
                    output.Add(CurrencyPart.MainSingluar, Cybevex.QAWizard.Resources.Strings.Won);
                    output.Add(CurrencyPart.MainPlural, Cybevex.QAWizard.Resources.Strings.WonPlural);
                    output.Add(CurrencyPart.FractionalSingluar, Cybevex.QAWizard.Resources.Strings.Jeon);
                    output.Add(CurrencyPart.FractionalPlural, Cybevex.QAWizard.Resources.Strings.JeonPlural);
                    break;
                case "JPY":
                    output.Add(CurrencyPart.MainSingluar, Cybevex.QAWizard.Resources.Strings.Yen);
                    output.Add(CurrencyPart.MainPlural, Cybevex.QAWizard.Resources.Strings.YenPlural);
                    break;
                case "CNY":
                    output.Add(CurrencyPart.MainSingluar, Cybevex.QAWizard.Resources.Strings.Yuan);
                    output.Add(CurrencyPart.MainPlural, Cybevex.QAWizard.Resources.Strings.YuanPlural);
                    output.Add(CurrencyPart.FractionalSingluar, Cybevex.QAWizard.Resources.Strings.Fen);
                    output.Add(CurrencyPart.FractionalPlural, Cybevex.QAWizard.Resources.Strings.FenPlural);
                    break;
            }

            // Adds fractional names for codes the first switch gave only main-unit names. Grouping
            // them here lets currencies with different main units share one hundredth name; for
            // example, ZAR, LKR, MUR and SCR all take Cent.
            switch (currency)
            {
                case "ZAR":
                case "LKR":
                case "MUR":
                case "SCR":
                    output.Add(CurrencyPart.FractionalSingluar, Cybevex.QAWizard.Resources.Strings.Cent);
                    output.Add(CurrencyPart.FractionalPlural, Cybevex.QAWizard.Resources.Strings.CentPlural);
                    break;
                case "ARS":
                case "CLP":
                case "COP":
                case "CUC":
                case "CUP":
                case "DOP":
                case "MXN":
                case "BRL":
                    output.Add(CurrencyPart.FractionalSingluar, Cybevex.QAWizard.Resources.Strings.Centavo);
                    output.Add(CurrencyPart.FractionalPlural, Cybevex.QAWizard.Resources.Strings.CentavoPlural);
                    break;
                case "UYU":
                    output.Add(CurrencyPart.FractionalSingluar, Cybevex.QAWizard.Resources.Strings.Centesimo);
                    output.Add(CurrencyPart.FractionalPlural, Cybevex.QAWizard.Resources.Strings.CentesimoPlural);
                    break;
                case "INR":
                case "PKR":
                    output.Add(CurrencyPart.FractionalSingluar, Cybevex.QAWizard.Resources.Strings.Paisa);
                    output.Add(CurrencyPart.FractionalPlural, Cybevex.QAWizard.Resources.Strings.PaisaPlural);
                    break;
                case "NPR":
                    output.Add(CurrencyPart.FractionalSingluar, Cybevex.QAWizard.Resources.Strings.Paisas);
                    output.Add(CurrencyPart.FractionalPlural, Cybevex.QAWizard.Resources.Strings.PaisasPlural);
                    break;
                case "MYR":
                case "JPY":
                case "IDR":
                    output.Add(CurrencyPart.FractionalSingluar, Cybevex.QAWizard.Resources.Strings.Sen);
                    output.Add(CurrencyPart.FractionalPlural, Cybevex.QAWizard.Resources.Strings.SenPlural);
                    break;
                case "PHP":
                    output.Add(CurrencyPart.FractionalSingluar, Cybevex.QAWizard.Resources.Strings.Sentimo);
                    output.Add(CurrencyPart.FractionalPlural, Cybevex.QAWizard.Resources.Strings.SentimoPlural);
                    break;
            }

            return output;
        }

        /// <summary>
        /// Spells 1 to 999 from the index table, and the output ends with a space. With useAnd, a
        /// value below 100 gets a leading And word. A value of 100 or more gets And between the
        /// hundreds and any remainder in either case. An input of 0 without useAnd returns null.
        /// </summary>
        public static string HundredsTensUnits(string[] numberText, long testValue, bool useAnd = false, bool doHyphenation = false)
        {
            String output = null;
            Int64 thisVal = 0;
            bool hyphen = false;

            // For example, 342 takes hundreds digit 3, giving the Three and Hundred words, and
            // then And because 42 remains.
            if (testValue > 99) //between 100 and 999
            {
                thisVal = testValue / 100;
                output = numberText[thisVal] + " " + Cybevex.QAWizard.Resources.Strings.Hundred + " ";
                //Remove times hundred
                testValue = testValue - thisVal * 100;
                if (testValue > 0)
                    output = output + Cybevex.QAWizard.Resources.Strings.And + " ";
            }
            else if (useAnd)
                output = output + Cybevex.QAWizard.Resources.Strings.And + " ";

            // The value 20 itself falls through to the units lookup below, where index 20 holds
            // Twenty. For 47 the tens digit is 4, which maps to index 22, leaving 7.
            if (testValue > 20) //between 20 and 99
            {
                thisVal = testValue / 10;
                output = output + numberText[(thisVal + 18)] + " ";
                testValue = testValue - thisVal * 10;
                hyphen = doHyphenation;
            }

            if (testValue > 0) //between 1 and 19   or   between 20 and 99
            {
                // TrimEnd with an empty char array trims whitespace. This removes the space after
                // the tens word so the hyphen attaches directly, as in Forty-Seven.
                if (hyphen)
                    output = output.TrimEnd(new char[] { }) + "-";

                // Units and teens index the table directly, so 13 uses its own Thirteen entry
                // rather than a tens-plus-units split.
                output += numberText[testValue] + " ";
            }
            return output;
        }

        /// <summary>
        /// Spells a whole number in Spanish by recursing over value ranges, with no trailing space.
        /// stripOForUno selects OneNoO for a final one and TwentyOne for 21. The counts before
        /// Thousand, Million and Billions are always spelled with stripOForUno set. 17 to 19 and
        /// most of the twenties are built from a prefix plus lowercased units, and 31 to 99 join
        /// tens and units with the And word.
        /// </summary>
        private static string IntegerPartEs(long value, bool stripOForUno)
        {
            String output = "";

            // Ranges are tested in ascending order, so each branch can assume every smaller case
            // was already handled. For example, 35 gives the Thirty word, And, then Five, and 250
            // gives the two-hundreds form followed by the Fifty word.
            if (value == 0)
                output = Cybevex.QAWizard.Resources.Strings.Zero;
            else if (value == 1 && stripOForUno)
                output = Cybevex.QAWizard.Resources.Strings.OneNoO;
            else if (value == 1)
                output = Cybevex.QAWizard.Resources.Strings.One;
            else if (value == 2)
                output = Cybevex.QAWizard.Resources.Strings.Two;
            else if (value == 3)
                output = Cybevex.QAWizard.Resources.Strings.Three;
            else if (value == 4)
                output = Cybevex.QAWizard.Resources.Strings.Four;
            else if (value == 5)
                output = Cybevex.QAWizard.Resources.Strings.Five;
            else if (value == 6)
                output = Cybevex.QAWizard.Resources.Strings.Six;
            else if (value == 7)
                output = Cybevex.QAWizard.Resources.Strings.Seven;
            else if (value == 8)
                output = Cybevex.QAWizard.Resources.Strings.Eight;
            else if (value == 9)
                output = Cybevex.QAWizard.Resources.Strings.Nine;
            else if (value == 10)
                output = Cybevex.QAWizard.Resources.Strings.Ten;
            else if (value == 11)
                output = Cybevex.QAWizard.Resources.Strings.Eleven;
            else if (value == 12)
                output = Cybevex.QAWizard.Resources.Strings.Twelve;
            else if (value == 13)
                output = Cybevex.QAWizard.Resources.Strings.Thirteen;
            else if (value == 14)
                output = Cybevex.QAWizard.Resources.Strings.Fourteen;        //catorce
            else if (value == 15)
                output = Cybevex.QAWizard.Resources.Strings.Fifteen;
            else if (value == 16)
                output = Cybevex.QAWizard.Resources.Strings.Sixteen;
            else if (value < 20)
                output = Cybevex.QAWizard.Resources.Strings.TenAnd + IntegerPartEs(value - 10, false).ToLower();
            else if (value == 20)
                output = Cybevex.QAWizard.Resources.Strings.Twenty;
            else if (value == 21 && stripOForUno)                                   //veintiuno planes or veintiun planes
                output = Cybevex.QAWizard.Resources.Strings.TwentyOne;
            else if (value == 22)                                                   //veintidos planes
                output = Cybevex.QAWizard.Resources.Strings.TwentyTwo;
            else if (value == 23)                                                   //veintitres planes
                output = Cybevex.QAWizard.Resources.Strings.TwentyThree;
            else if (value == 26)                                                   //veintiseis
                output = Cybevex.QAWizard.Resources.Strings.TwentySix;
            else if (value < 30)
                output = Cybevex.QAWizard.Resources.Strings.TwentyAnd + IntegerPartEs(value - 20, stripOForUno).ToLower();
            else if (value == 30)
                output = Cybevex.QAWizard.Resources.Strings.Thirty;
            else if (value == 40)
                output = Cybevex.QAWizard.Resources.Strings.Forty;
            else if (value == 50)
                output = Cybevex.QAWizard.Resources.Strings.Fifty;
            else if (value == 60)
                output = Cybevex.QAWizard.Resources.Strings.Sixty;
            else if (value == 70)
                output = Cybevex.QAWizard.Resources.Strings.Seventy;
            else if (value == 80)
                output = Cybevex.QAWizard.Resources.Strings.Eighty;
            else if (value == 90)
                output = Cybevex.QAWizard.Resources.Strings.Ninety;
            else if (value < 100)
                output = IntegerPartEs((value / 10 * 10), false) + " " + Cybevex.QAWizard.Resources.Strings.And + " " + IntegerPartEs(value % 10, stripOForUno);
            else if (value == 100)
                output = Cybevex.QAWizard.Resources.Strings.Hundred;
            else if (value < 200)
                output = Cybevex.QAWizard.Resources.Strings.OneHundred + " " + IntegerPartEs(value - 100, stripOForUno);
            else if (value == 200 || value == 300 || value == 400 || value == 600 || value == 800)
                output = IntegerPartEs(value / 100, false) + Cybevex.QAWizard.Resources.Strings.Hundreds.ToLower();
            else if (value == 500)
                output = Cybevex.QAWizard.Resources.Strings.FiveHundred;
            else if (value == 700)
                output = Cybevex.QAWizard.Resources.Strings.SevenHundred;
            else if (value == 900)
                output = Cybevex.QAWizard.Resources.Strings.NineHundred;
            else if (value < 1000)
                output = IntegerPartEs((value / 100 * 100), false) + " " + IntegerPartEs(value % 100, stripOForUno);
            else if (value == 1000)
                output = Cybevex.QAWizard.Resources.Strings.Thousand;
            else if (value < 2000)
                output = Cybevex.QAWizard.Resources.Strings.Thousand + " " + IntegerPartEs(value % 1000, stripOForUno);
            else if (value < 1_000_000)
            {
                // Covers 2000 to 999999. A count of 21 becomes TwentyOne before Thousand, and a
                // zero remainder adds nothing.
                output = IntegerPartEs(value / 1000, true) + " " + Cybevex.QAWizard.Resources.Strings.Thousand;
                if (value % 1000 > 0)
                    output = output + " " + IntegerPartEs(value % 1000, stripOForUno);
            }
            else if (value == 1_000_000)
                output = Cybevex.QAWizard.Resources.Strings.OneMillion;
            else if (value < 2_000_000)
                output = Cybevex.QAWizard.Resources.Strings.OneMillion + " " + IntegerPartEs(value % 1_000_000, stripOForUno);
            else if (value < 1_000_000_000_000)
            {
                // Covers 2000000 up to but not including 10^12, using the plain Million word after
                // the count. For example, 3500000 gives Three, Million, then the five-hundred form
                // followed by Thousand.
                output = IntegerPartEs((value / 1_000_000), true) + " " + Cybevex.QAWizard.Resources.Strings.Million;

                if (value - (value / 1_000_000) * 1_000_000 > 0)
                    output = output + " " + IntegerPartEs(value - (value / 1_000_000) * 1_000_000, stripOForUno);
            }
            else if (value == 1_000_000_000_000)
                output = Cybevex.QAWizard.Resources.Strings.OneBillion;
            else if (value < 2_000_000_000_000)
                output = Cybevex.QAWizard.Resources.Strings.OneBillion + " " + IntegerPartEs(value - (value / 1_000_000_000_000) * 1_000_000_000_000, stripOForUno);
            else
            {
                // From 2 times 10^12 upward, the count is spelled recursively before the Billions
                // word, and any remainder below 10^12 follows.
                output = IntegerPartEs((value / 1_000_000_000_000), true) + " " + Cybevex.QAWizard.Resources.Strings.Billions;

                if (value - (value / 1_000_000_000_000) * 1_000_000_000_000 > 0)
                    output = output + " " + IntegerPartEs(value - (value / 1_000_000_000_000) * 1_000_000_000_000, stripOForUno);
            }

            return output;
        }

        /// <summary>
        /// Spells the fraction digit by digit after the Point word. The invariant culture
        /// guarantees a dot, and the caller passes a non-zero, non-negative value below 1, so the
        /// text after the dot is all digits. Trailing zeros from the decimal's scale are spelled as
        /// well, so 3.50 gives Point Five Zero.
        /// </summary>
        private static string DecimalToText(string[] numberText, decimal decimalPart, bool forCurrency)
        {
            string valueAfterDecimal = decimalPart.ToString(System.Globalization.CultureInfo.InvariantCulture);
            valueAfterDecimal = valueAfterDecimal.Substring(valueAfterDecimal.IndexOf('.') + 1);
            String output = Cybevex.QAWizard.Resources.Strings.Point;

            // Spanish currency special case: a fraction of exactly one tenth, whose digit text is
            // 1, uses the OneNoO form instead of the One entry.
            if ((valueAfterDecimal == "1" && System.Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName.Equals("es", StringComparison.OrdinalIgnoreCase)) && forCurrency)
            {
                return output + " " + Cybevex.QAWizard.Resources.Strings.OneNoO;
            }

            // Each character is a single digit, so Convert.ToInt32 yields 0 to 9 and indexes the
            // word directly. For example, 0.75 gives Point Seven Five.
            for (int digit = 0; digit < valueAfterDecimal.Length; digit++)
            {
                output = output + " " + numberText[System.Convert.ToInt32(valueAfterDecimal.Substring(digit, 1))];
            }
            return output;
        }

        #endregion
    }
}
