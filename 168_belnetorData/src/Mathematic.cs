using System;
using System.Globalization;

namespace belnetor.Data
{
    /// <summary>
    /// Expose static methodes to mathematic operations
    /// </summary>
    public class Mathematic
    {
        /// <summary>
        /// Rundet eine Zahl kaufmännisch ab
        /// </summary>
        public static double Round(double value, int decimals)
        {
            // For example, 2 decimals gives a unit of 0.01.
            return RoundToUnit(value, 1 / Math.Pow(10, decimals));
        }
        /// <summary>
        /// Rundet eine Zahl kaufmännisch ab
        /// </summary>
        public static decimal Round(decimal value, int decimals)
        {
            // Math.Pow goes through double. For larger decimals the unit is the decimal conversion
            // of that double.
            return RoundToUnit(value, new decimal(1) / Convert.ToDecimal(Math.Pow(10, decimals)));
        }

        /// <summary>
        /// Same rule as ArtikelMengen.Transform: plain rounding, then 1 rounds up and 2 rounds down
        /// by one step when the plain result is off in that direction.
        /// </summary>
        public static decimal Round(decimal value, int decimals, short roundingType)
        {
            var result = Round(value, decimals);
            //Abhandlung nach definierter Rundungsart
            switch (roundingType)
            {

                case 1:                         //AUFRUNDEN
                    if (result < value)
                    {
                        result += Convert.ToDecimal(1 / Math.Pow(10, decimals));
                    }
                    break;


                case 2:                         //ABRUNDEN
                    if (result > value)
                    {
                        result -= Convert.ToDecimal(1 / Math.Pow(10, decimals));
                    }
                    break;

            }
            return result;

        }

        public static double RoundToUnit(double value, double unit)
        {
            // The extra 0.0000001 pushes halves that double stores just below .5 upward. The sign
            // is applied separately, so negative values round away from zero too.
            return Math.Sign(value) * Math.Floor(Math.Abs(value) / unit + 0.5000001) * unit;
        }

        public static decimal RoundToUnit(decimal value, decimal unit)
        {
            // new decimal(5,0,0,false,1) is 0.5, so exact halves round away from zero. For
            // example, 2.345 to 0.01 gives 2.35, and -2.345 gives -2.35.
            return (decimal)Math.Sign(value) * Fix((Math.Abs(value) / unit) + new decimal(5, 0, 0, false, 1)) * unit;
        }

        public static decimal Fix(decimal value)
        {
            // Truncates toward zero, so -2.7 gives -2.
            return (decimal)Math.Sign(value) * Math.Floor(Math.Abs(value));
        }

        public static string IncrementExpression(string counter)
        { return IncrementExpression(counter, false); }

        /// <summary>
        /// Steps the last digit run and keeps its width. For example, "A009" gives "A010", "A999"
        /// gives "A1000", "X12B" gives "X13B". In descending mode, a run of 0 is returned
        /// unchanged.
        /// </summary>
        public static string IncrementExpression(string counter, bool desc)
        {
            try
            {
                string num = string.Empty,
                    str = string.Empty,
                    sNum = string.Empty,
                    result;

                result = counter;
                // An empty counter becomes "1" when counting up. The loop below does not run for
                // an empty string.
                if(counter.Length == 0 && !desc)
                result = "1";

                // Scans from the end. Non-digits after the last digit run are collected as the
                // suffix, and everything before the run is the prefix.
                for (int i = counter.Length; i >= 1; i--)
                {
                    if (Char.IsDigit(counter[i - 1]) == true)
                        num = counter[i - 1] + num;
                    else
                    {
                        if (num.Length > 0)
                        {
                            str = counter.Substring(0, i);
                            break;
                        }
                        else
                            sNum = counter[i - 1] + sNum;
                    }
                }

                if (num.Length > 0)
                {
                    // Digit runs above int.MaxValue overflow, and the exception reaches the caller.
                    int l = Convert.ToInt32(num, CultureInfo.InvariantCulture);

                    string s;
                    if(desc)
                    {
                        if (l <= 0)
                            return result;

                        s = Convert.ToString(l-1, CultureInfo.InvariantCulture);
                    }
                    else
                        s = Convert.ToString(l+1, CultureInfo.InvariantCulture);

                    // Left-pads with zeros and then keeps the larger of the old and new width, so
                    // leading zeros survive and the length can grow.
                    string add_s = (new string('0', counter.Length)) + s;
                    int n = Math.Max(s.Length, num.Length);
                    int iLen = add_s.Length;
                    int iStart = iLen - n;
                    string inc = add_s.Substring(iStart, iLen - iStart);

                    result = str + inc + sNum;
                }
                return result;
            }
            catch //Overflow
            {
                // On any failure, the exception is passed on to the caller.
                throw;
            }
        }

        /// <summary>
        /// Determines whether an expression can be rated as a numeric value
        /// </summary>
        public static bool IsNumeric(object expression)
        {
            double retNum;

            // NumberStyles.Any also accepts signs, decimal points and thousands separators, so
            // "1,2" counts as numeric.
            bool isNum = Double.TryParse(Convert.ToString(expression, CultureInfo.InvariantCulture), NumberStyles.Any, NumberFormatInfo.InvariantInfo, out retNum);
            return isNum;
        }

        /// <summary>
        /// Provides functionality to compare floating point numbers for equality
        /// </summary>
        public static bool Equals(double value1, double value2)
        {
            // Exact comparison with no tolerance, although NaN equals NaN.
            return value1.Equals(value2);
        }
        /// <summary>
        /// Provides functionality to compare floating point numbers for equality
        /// </summary>
        public static bool Equals(float value1, float value2)
        {
            return value1.Equals(value2);
        }

        /// <summary>
        /// Returns one check digit from a digit-table recursion. Inputs that count as numeric but
        /// hold non-digit characters such as '-' or '.' give empty text.
        /// </summary>
        public static string Modulo10(string number)
        {
            if (!Mathematic.IsNumeric(number))
                return string.Empty;

            int i,
                digit,
                product = 0;
            string ntab = string.Concat("0946827135", "0946827135");

            for (i = 0; i <= (number.Length - 1); i++)
            {
                digit = (int)number[i] - 48;
                if (digit < 0 || digit > 9)
                    return string.Empty;
                product = (int)ntab[product + digit] - 48;
            }

            return new string((char)(48 + ((10 - product) % 10)), 1);
        }
    }

}
