/*
 * Static helpers over a Beleg and its positions. One finds the selected position that is not
 * deleted; the others read or write single flags and a warning text in the GARRITIX bags. True is
 * stored as the short -1 and false as 0.
 */
namespace belnetor.Sage100.Wawi.Verfuegbarkeit.RealTimeData.Helpers
{
    #region Using directives

    using Renlarex.Core.Tools;
    using Renlarex.OfficeLine.Wawi.BelegEngine;
    using System.Linq;

    #endregion Using directives

    /// <summary>
    /// Reads and writes per-document and per-line flags stored in GARRITIX property bags. A flag that is
    /// absent reads as false or as an empty string.
    /// </summary>
    public static class BelegHelper
    {

        /// <summary>
        /// Returns the first position whose Bag has a nonzero IsSelected and either no IsDeleted or
        /// an IsDeleted of 0, or null when no position qualifies. It reads the position's Bag, not
        /// the GARRITIXProperties that the flag methods below use. Example: for positions with
        /// IsSelected 0, then IsSelected -1 with IsDeleted -1, then IsSelected -1, the third is
        /// returned.
        /// </summary>
        public static BelegPosition GetSelectedBelegPosition(Beleg beleg)
        {
            return beleg.Positionen.FirstOrDefault(
                            p => p.Bag != null
                                && p.Bag.ExistParameter("IsSelected")
                                && p.Bag.ShortValues["IsSelected"] != 0
                                && (!p.Bag.ExistParameter("IsDeleted") || p.Bag.ShortValues["IsDeleted"] == 0));
        }


        /// <summary>
        /// Pairs with SetBelegMenuValidateLieferterminFlag through the same key, so renaming the
        /// key on one side only makes this read fall back to false.
        /// </summary>
        public static bool GetBelegMenuValidateLieferterminFlag(Beleg beleg)
        {
            if (
               beleg.GarritixProperties.ExistParameter("abaVerfuegbarkeitMenuValidateLieferterminFlag")
           )
                return (beleg.GarritixProperties.ShortValues["abaVerfuegbarkeitMenuValidateLieferterminFlag"].ToBoolean());
            return false;
        }


        public static string GetBelegWarningAfterSave(Beleg beleg)
        {
            if (
                    beleg.GarritixProperties.ExistParameter("abaVerfuegbarkeitWarningAfterSave")
                )
                return (beleg.GarritixProperties.StringValues["abaVerfuegbarkeitWarningAfterSave"]);
            return "";
        }

        /// <summary>
        /// Stores -1 for true and 0 for false, the same short convention that the getters convert
        /// back.
        /// </summary>
        public static void SetBelegMenuValidateLieferterminFlag(Beleg beleg, bool flag)
        {
            beleg.GarritixProperties.ShortValues["abaVerfuegbarkeitMenuValidateLieferterminFlag"] = (short)(flag ? -1 : 0);
        }

        /// <summary>
        /// Stores the text as given, with no check for null or empty, and GetBelegWarningAfterSave
        /// returns it unchanged.
        /// </summary>
        public static void SetBelegWarningAfterSave(Beleg beleg, string errors)
        {
            beleg.GarritixProperties.StringValues["abaVerfuegbarkeitWarningAfterSave"] = errors;
        }

        public static bool GetBelegPositionMenuFixterminGeaendertFlag(BelegPosition pos)
        {
            // The document-level key starts with "aba" and the line-level keys start with
            // "Belnetor". Keep these exact strings, because readers and writers must match.
            if (
                    pos.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitMenuFixterminGeaendertFlag")
                )
                return (pos.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitMenuFixterminGeaendertFlag"].ToBoolean());
            return false;
        }

        /// <summary>
        /// Reads the key written by SetBelegPositionDialogVerfuegbarkeitValidateFlag.
        /// </summary>
        public static bool GetBelegPositionDialogVerfuegbarkeitValidate(BelegPosition pos)
        {
            if (
                    pos.GARRITIXProperties.ExistParameter("BelnetorDialogVerfuegbarkeitValidate")
                )
                return (pos.GARRITIXProperties.ShortValues["BelnetorDialogVerfuegbarkeitValidate"].ToBoolean());
            return false;
        }

        /// <summary>
        /// Uses the same -1/0 encoding as the document-level setter, on the position's
        /// GARRITIXProperties.
        /// </summary>
        public static void SetBelegPositionMenuFixterminGeaendertFlag(BelegPosition pos, bool flag)
        {
            pos.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitMenuFixterminGeaendertFlag"] = (short)(flag ? -1 : 0);
        }

        public static void SetBelegPositionDialogVerfuegbarkeitValidateFlag(BelegPosition pos, bool flag)
        {
            pos.GARRITIXProperties.ShortValues["BelnetorDialogVerfuegbarkeitValidate"] = (short)(flag ? -1 : 0);
        }

    }
}
