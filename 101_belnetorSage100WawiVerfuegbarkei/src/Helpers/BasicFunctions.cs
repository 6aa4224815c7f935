using System.Linq;
using belnetor.OfficeLine.Wawi.abaTools;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Extensions;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Helpers
{
    /// <summary>
    /// Shared functions of the availability check: the licence of the add-on (Constants.Security), the check field of a
    /// check mode, the setup's default delivery date and the delivery date rules of a document.
    /// </summary>
    public static class BasicFunctions
    {
        public static void LizenzEdit(Mandant man, ApplicationStateInfo errors)
        {
            Security.LicenseEdit(man, Constants.Security.AppId, Constants.Security.AppName, Constants.Security.AppRevision,
                Constants.Security.IsClientLic, Constants.Security.IsLightVersion, errors);
        }

        /// <summary>True when the licence library accepts the licence; its messages go to <paramref name="errors"/>.</summary>
        public static bool Lizenzpruefung(Mandant man, object addIn, bool silentValidation, ApplicationStateInfo errors)
        {
            var licErrors = new LicErrorCollection();
            var license = Security.GetLicense(man, Constants.Security.AppId, Constants.Security.AppName, Constants.Security.AppRevision,
                Constants.Security.IsClientLic, Constants.Security.IsLightVersion, silentValidation, errors);
            return license != null && license.bValidate(ref addIn, silentValidation, ref licErrors);
        }

        /// <summary>A document whose GARRITIX property IgnoreVerfuegbarkeit is -1 is not checked.</summary>
        public static bool IgnoreVerfuegbarkeitBeleg(Beleg beleg)
        {
            return beleg.GarritixProperties.ExistParameter(Constants.GarritixProperties.Beleg.IgnoreVerfuegbarkeit)
                && beleg.GarritixProperties.ShortValues[Constants.GarritixProperties.Beleg.IgnoreVerfuegbarkeit] == -1;
        }

        /// <summary>The user field of the sales document type that switches the check of a mode on; empty for other modes.</summary>
        public static string GetCheckField(this Enums.BelegCheckMode checkMode)
        {
            switch (checkMode)
            {
                case Enums.BelegCheckMode.Transform: return Constants.UserFields.BelegartVkPruefeVerfuegbarkeitBelegTransform;
                case Enums.BelegCheckMode.Save: return Constants.UserFields.BelegartVkPruefeVerfuegbarkeitBelegBeforeSave;
                case Enums.BelegCheckMode.PosEingabe: return Constants.UserFields.BelegartVkPruefeVerfuegbarkeitPosEingabe;
            }
            return string.Empty;
        }

        /// <summary>The setup's default delivery date (for lines that are not available); null when none is set.</summary>
        public static System.DateTime? GetDefaultLiefertermin(Mandant man)
        {
            var value = man.PropertyManager.GetValue(Constants.ManPropVerfuegbarkeit.StandardLieferterminBeiNichtVerfuegbarkeit);
            return DateTimeHelper.IsValidDate(value) ? ConversionHelper.ToDateTime(value) : (System.DateTime?)null;
        }

        /// <summary>Lines of the document without a valid delivery date get the setup's default date.</summary>
        public static void SetDefaultLiefertermin(Mandant man, Beleg beleg)
        {
            foreach (var pos in beleg.PositionenArtikel().Where(p => !p.Liefertermin.IsValidDate()).ToList())
                BelegHelper.SetBelegPositionLieferterminDefault(man, pos);
        }

        public static bool MitAbfrageFixtermin(Mandant man, Beleg beleg) => BelegHelper.BelegartMitFixtermin(man, beleg.Kennzeichen, beleg.A0Konto);

        /// <summary>
        /// True when the delivery dates of the document are valid: a customer without partial deliveries
        /// (USER_Teilmengenlieferung) gets all article lines on one date.
        /// </summary>
        public static bool ValidateLiefertermin(Mandant man, Beleg beleg)
        {
            var teilmengen = man.MainDevice.QueryFirstOrDefault<bool>(
                "SELECT ISNULL(USER_Teilmengenlieferung, 0) FROM ELBELORKontokorrent WITH (NOLOCK) WHERE Mandant = @Mandant AND Kto = @Kto",
                new { Mandant = (short)man.Id, Kto = beleg.A0Konto });
            return teilmengen || beleg.PositionenArtikel().Select(p => p.Liefertermin.Date).Distinct().Count() <= 1;
        }
    }
}
