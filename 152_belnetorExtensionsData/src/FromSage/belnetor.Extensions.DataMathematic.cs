/*
 * Numeric helpers: half-away-from-zero rounding to a number of decimals or to any unit, rounding
 * forced up or down, truncation, min/max wrappers, a numeric test, a counter-string increment and
 * a table-driven check digit. The Round overloads turn the decimal count into a unit and hand it
 * to RoundToUnit, and the decimal RoundToUnit truncates with Fix. Modulo10 calls IsNumeric first,
 * and IncrementExpression uses Max to size its zero padding. No state is kept between calls.
 */
using System;
using System.Globalization;

namespace belnetor.Extensions.Data.FromSage
{
    public static class Mathematic
    {
        /// <summary>
        /// A count of 2 gives the unit 0.01; a negative count gives a unit above one, so decimals
        /// -1 rounds to tens.
        /// </summary>
        public static double Round(double value, int decimals)
        {
            return RoundToUnit(value, 1 / Math.Pow(10, decimals));
        }

        public static decimal Round(decimal value, int decimals)
        {
            // Convert.ToDecimal throws OverflowException once 10 to the power decimals leaves the
            // decimal range, that is above 28 decimals.
            return RoundToUnit(value, 1 / Convert.ToDecimal(Math.Pow(10, decimals)));
        }

        /// <summary>
        /// roundingType 1 moves the nearest result to the smallest multiple of the unit not below
        /// value, and 2 to the largest not above it; any other value keeps nearest rounding.
        /// Example: 1.231 at two decimals rounds to 1.23, which is below, so type 1 gives 1.24;
        /// 1.236 rounds to 1.24, which is above, so type 2 gives 1.23.
        /// </summary>
        public static decimal Round(decimal value, int decimals, short roundingType)
        {
            decimal rv = Round(value, decimals);

            switch (roundingType)
            {
                case 1:
                    if (rv < value) // auf aufwaerts runden
                        rv += Convert.ToDecimal(1 / Math.Pow(10, decimals));
                    break;
                case 2:
                    if (rv > value) // auf abwaerts runden
                        rv -= Convert.ToDecimal(1 / Math.Pow(10, decimals));
                    break;
            }

            return rv;
        }

        /// <summary>
        /// Rounds half away from zero to a multiple of unit by working on the magnitude and
        /// restoring the sign; zero stays zero because Math.Sign(0) is 0. The addend sits a hair
        /// above one half so that quotients binary floating point holds just under .5 still round
        /// up: 2.345 / 0.01 may come out slightly under 234.5, but adding 0.5000001 floors to 235,
        /// giving 2.35.
        /// </summary>
        public static double RoundToUnit(double value, double unit)
        {
            return Math.Sign(value) * Math.Floor(Math.Abs(value) / unit + 5.000001e-001) * unit;
        }

        /// <summary>
        /// Same half-away-from-zero rule in exact decimal arithmetic, so a plain 0.5 is enough:
        /// 1.25 with unit 0.1 gives 12.5 + 0.5 = 13, hence 1.3, and -1.25 gives -1.3. A zero unit
        /// throws DivideByZeroException.
        /// </summary>
        public static decimal RoundToUnit(decimal value, decimal unit)
        {
            return Math.Sign(value) * Fix(Math.Abs(value) / unit + 5.0e-001M) * unit;
        }

        /// <summary>
        /// Truncates a number to an integer by removing the decimal, or fractional, part of the number.
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public static decimal Fix(decimal value)
        {
            // 2.7 becomes 2 and -2.7 becomes -2, whereas Math.Floor would give -3 for the latter.
            return Math.Sign(value) * Math.Floor(Math.Abs(value));
        }

        public static short Max(short n1, short n2)
        {
            return (Math.Max(n1, n2));
        }

        public static decimal Max(decimal c1, decimal c2)
        {
            return (Math.Max(c1, c2));
        }

        public static int Max(int l1, int l2)
        {
            return (Math.Max(l1, l2));
        }

        public static short Min(short n1, short n2)
        {
            return (Math.Min(n1, n2));
        }

        public static decimal Min(decimal c1, decimal c2)
        {
            return (Math.Min(c1, c2));
        }

        public static int Min(int l1, int l2)
        {
            return (Math.Min(l1, l2));
        }

        public static string IncrementExpression(string counter)
        {
            return IncrementExpression(counter, false);
        }

        /// <summary>
        /// Scanning from the end, trailing non-digits are kept as a suffix, the last run of digits
        /// is read as the number, and everything before that run is kept as a prefix. The number
        /// moves by one and is left-padded with zeros to its old width, growing if needed.
        /// Examples: "AB12CD" gives "AB13CD", "A009" gives "A010", "99" gives "100", and descending
        /// "A010" gives "A009".
        /// </summary>
        public static string IncrementExpression(string counter, bool desc)
        {
            try
            {
                String accumOutput = String.Empty;
                String accumDigits = String.Empty;
                String accumLetters = String.Empty;

                // Null counts as empty. An empty counter becomes "1" when ascending and stays
                // empty when descending, and a counter with no digits comes back unchanged.
                counter = counter ?? String.Empty;
                String result = counter;
                if (counter.Length == 0 && !desc) result = "1";
                for (int x = counter.Length; x >= 1; x--)
                {
                    if (char.IsDigit(counter[x - 1]))
                    {
                        accumDigits = counter.Substring(x - 1, 1) + accumDigits;
                    }
                    else
                    {
                        if (accumDigits.Length > 0)
                        {
                            // Once a digit run has begun, the first non-digit ends it and the text
                            // up to and including that character becomes the prefix, so earlier
                            // digit runs are left alone.
                            accumOutput = counter.Substring(0, x);
                            break;
                        }
                        accumLetters = counter.Substring(x - 1, 1) + accumLetters;
                    }
                }
                if (accumDigits.Length > 0)
                {
                    Int32 accumNumber = Convert.ToInt32(accumDigits, CultureInfo.InvariantCulture);
                    String calcNumber;
                    if (desc)
                    {
                        // Counting down stops at zero: "A000" is returned as it is rather than
                        // going negative.
                        if (accumNumber <= 0) return result;

                        calcNumber = Convert.ToString(accumNumber - 1, CultureInfo.InvariantCulture);
                    }
                    else calcNumber = Convert.ToString(accumNumber + 1, CultureInfo.InvariantCulture);

                    // The zero string is as long as the whole counter, which always covers the
                    // padding needed. The tail kept is the longer of the new and old digit counts,
                    // so "009" plus one reads "010" and "9" plus one reads "10".
                    var retDigits = (new string('0', counter.Length) + calcNumber).Substring(((new string('0', counter.Length) + calcNumber).Length) - Max(calcNumber.Length, accumDigits.Length));
                    result = accumOutput + retDigits + accumLetters;
                }
                return result;
            }
            catch
            {
                // Digit runs beyond Int32, or other errors, are passed on to the caller.
                throw;
            }
        }

        /// <summary>
        /// Null converts to an empty string, which fails. NumberStyles.Any also admits signs,
        /// thousands and decimal separators, currency symbols, exponents, parentheses and
        /// surrounding blanks, all read with invariant rules, so "1,000.5" and "(3)" count as
        /// numeric.
        /// </summary>
        public static bool IsNumeric(object expression)
        {
            return double.TryParse(Convert.ToString(expression, CultureInfo.InvariantCulture), NumberStyles.Any,
                NumberFormatInfo.InvariantInfo, out double _);
        }

        /// <summary>
        /// Uses Equals rather than ==, so NaN counts as equal to NaN; otherwise the comparison is
        /// exact, with no tolerance.
        /// </summary>
        public static bool Equals(double value1, double value2)
        {
            return value1.Equals(value2);
        }

        public static bool Equals(float value1, float value2)
        {
            return value1.Equals(value2);
        }

        /// <summary>
        /// Computes one check digit with a carry that starts at 0 and is replaced, digit by digit,
        /// by the table entry at carry plus digit. The table is written twice so that this index,
        /// at most 18, needs no wrap-around. The result is (10 - carry) % 10 as one character, so a
        /// final carry of 0 gives "0" and 3 gives "7". Null, empty or non-numeric input gives empty
        /// text.
        /// </summary>
        public static string Modulo10(string number)
        {
            if (!IsNumeric(number))
                return String.Empty;

            int m10 = 0;
            const String m10Tab = "0946827135";
            String m10Tab2 = m10Tab + m10Tab;

            for (var i = 0; i <= number.Length - 1; i++)
            {
                // Every character must be a digit 0-9; IsNumeric also accepts signs and
                // separators, so any other character gives empty text.
                int dig = (int)number[i] - 48;
                if (dig < 0 || dig > 9)
                    return String.Empty;
                m10 = (int)m10Tab2[m10 + dig] - 48;
            }
            return new String((char)(48 + ((10 - m10) % 10)), 1);
        }
    }
}
