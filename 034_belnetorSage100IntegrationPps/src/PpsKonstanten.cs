/*
 * Converts between textual feedback codes and numeric feedback types, in both directions, and
 * throws ArgumentOutOfRangeException for anything not listed. The two switches are kept in step by
 * hand, except that GF1 and GF2 go through the shared constants 101 and 102.
 */
using belnetor.Sage100.Integration.Pps.Properties;
using System;

namespace belnetor.Sage100.Integration.Pps
{
    public static class PpsKonstanten
    {
        #region Rückmeldungstyp
        public const short GesamtFertigmendungOhneUnterbaugruppen = 101;
        public const short GesamtFertigmendungMitUnterbaugruppen = 102;

        /// <summary>
        /// Matching is case-insensitive because the input is uppercased first, so "gf1" gives 101;
        /// a null code throws NullReferenceException before the switch.
        /// </summary>
        public static short RueckmeldungsTypFromKennzeichen(string kennzeichen)
        {
            switch (kennzeichen.ToUpper())
            {
                case "AP":
                    return 1;
                case "AR":
                // AR and MA both yield 2, but 2 maps back only to "MA", so "AR" does not survive a
                // round trip.
                case "MA":
                    return 2;
                case "VS":
                    return 7;
                case "KO":
                    return 3;
                case "FF":
                    return 4;
                case "SS":
                    return 5;
                case "FM":
                    return 6;
                case "WZ":
                    return 8;
                case "GF1":
                    return GesamtFertigmendungOhneUnterbaugruppen;
                case "GF2":
                    return GesamtFertigmendungMitUnterbaugruppen;
                default:
                    // The error text carries the uppercased code.
                    throw new ArgumentOutOfRangeException(string.Format(Resources.ErrorInvalidRueckmeldungsKennzeichen, kennzeichen.ToUpper()));
            }
        }

        /// <summary>
        /// Any value other than 1–8, 101 or 102 reaches the default branch and throws.
        /// </summary>
        public static string RueckmeldungsKennzeichenFromTyp(short rmTyp)
        {
            switch (rmTyp)
            {
                case 1:
                    return "AP";
                case 2:
                    return "MA";
                case 7:
                    return "VS";
                case 3:
                    return "KO";
                case 4:
                    return "FF";
                case 5:
                    return "SS";
                case 6:
                    return "FM";
                case 8:
                    return "WZ";
                case GesamtFertigmendungOhneUnterbaugruppen:
                    return "GF1";
                case GesamtFertigmendungMitUnterbaugruppen:
                    return "GF2";
                default:
                    throw new ArgumentOutOfRangeException(string.Format(Resources.ErrorInvalidRueckmeldungsKennzeichen, rmTyp));
            }
        }
        #endregion
    }
}
