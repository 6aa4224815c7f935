using belnetor.OfficeLine.Wawi.abaTools;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Tools;
using System.Linq;
using FaBeleg = Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg;
using Rueckmeldung = Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung;

namespace belnetor.Sage100.Reservierungen
{
    /// <summary>
    /// Shared functions of the reservations: the licence of the add-on (security app 93, Konstanten' name and
    /// revision) and the customer behind a production order.
    /// </summary>
    public static class BasicFunctions
    {
        private const short SecurityAppReservierungen = 93;

        public static void LizenzEdit(Mandant man, ApplicationStateInfo errors)
        {
            Security.LicenseEdit(man, SecurityAppReservierungen, Konstanten.SecurityAppNameReservierungen, Konstanten.SecurityAppRevision,
                Konstanten.SecurityAppClientLic, Konstanten.SecurityAppSupportsLightVersion, errors);
        }

        /// <summary>True when the licence library accepts the licence; its messages go to <paramref name="errors"/>.</summary>
        public static bool Lizenzpruefung(Mandant man, object addIn, bool silentValidation, ApplicationStateInfo errors)
        {
            var licErrors = new LicErrorCollection();
            var license = Security.GetLicense(man, SecurityAppReservierungen, Konstanten.SecurityAppNameReservierungen, Konstanten.SecurityAppRevision,
                Konstanten.SecurityAppClientLic, Konstanten.SecurityAppSupportsLightVersion, silentValidation, errors);
            return license != null && license.bValidate(ref addIn, silentValidation, ref licErrors);
        }

        /// <summary>
        /// The account and match code of the customer whose sales order position caused the production order; false when
        /// no sales order position is among its originators.
        /// </summary>
        public static bool GetVerursacherVerkaufKontoFaBeleg(Mandant man, FaBeleg faBeleg, out string kundennummer, out string matchcode)
        {
            kundennummer = matchcode = string.Empty;
            var verursacher = faBeleg.VerursacherCollection.FirstOrDefault(v => v.VerursacherTyp == DispositionBedarfsverursacher.Kundenauftragposition);
            if (verursacher == null) return false;
            kundennummer = GenericDeviceDapper.QueryFirstOrDefault<string>(man.MainDevice,
                "SELECT b.A0Empfaenger FROM KHKVKBelegePositionen p JOIN KHKVKBelege b ON b.Mandant = p.Mandant AND b.BelID = p.BelID WHERE p.Mandant = @Mandant AND p.BelPosID = @BelPosID",
                new { Mandant = man.Id, BelPosID = verursacher.VerursacherHandle });
            if (string.IsNullOrEmpty(kundennummer)) return false;
            matchcode = GenericDeviceDapper.QueryFirstOrDefault<string>(man.MainDevice, "SELECT Matchcode FROM ELBELORKontokorrent WHERE Mandant = @Mandant AND Kto = @Kto",
                new { Mandant = man.Id, Kto = kundennummer }) ?? string.Empty;
            return true;
        }

        /// <summary>
        /// A feedback with reference (e.g. from picking) names the production order but not its position: the material
        /// position of the order for the feedback's article becomes its reference, so the batches reserved for it can be
        /// taken over.
        /// </summary>
        public static void SetRueckmeldungBezug(Mandant man, Rueckmeldung rm)
        {
            if (rm == null || rm.BelegHandle == 0 || rm.BelegPositionsHandle != 0) return;
            rm.BelegPositionsHandle = GenericDeviceDapper.QueryFirstOrDefault<int>(man.MainDevice,
                "SELECT BelPosID FROM ELBELORPpsFaBelegePositionen WHERE Mandant = @Mandant AND BelID = @BelID AND RessourceTyp = 'MA' " +
                "AND RessourceNummer = @Artikel AND AuspraegungID = @Auspraegung ORDER BY Position",
                new { Mandant = man.Id, BelID = rm.BelegHandle, Artikel = rm.Artikelnummer, Auspraegung = rm.AuspraegungsHandle });
        }
    }
}
