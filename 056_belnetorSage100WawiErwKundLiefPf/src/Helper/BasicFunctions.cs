/*
 * Static helpers for license checks, for copying and resetting client-state keys in a
 * ParameterBag, and for keeping per-document values in the document's GarritixProperties bag. The
 * capture id is stored there under belnetorErwKundLief_BelegKtoArtikelErfassungsId. It is drawn
 * from a counter for abaTmpBelegeKontoArtikel only when the document has none yet, so later calls
 * reuse it. The validation id text is stored the same way under its own key. The document
 * accessors create the bag when it is null before reading or writing it.
 */
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Data;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using System.Data.SqlClient;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.Helper
{
    public static class BasicFunctions
    {
        public static bool BelegartMitKundenLieferantenArtikelPruefen(Mandant man, string kennzeichen, Erfassungsart erfassungsart)
        {
            return BelegartenData.BelegartMitKundenLieferantenArtikelPruefen(man, kennzeichen, erfassungsart);
        }

        public static bool Lizenzpruefung(Mandant man, bool silent, ApplicationStateInfo errors)
        {
            return Security.LicValid(man, 42, "Erweiterte Kunden- und Lieferanten-Pflege", 3, false, false, silent, errors);
        }

        public static void LicenseEdit(Mandant man, bool silent, ApplicationStateInfo errors)
        {
            Security.LicenseEdit(man, 42, "Erweiterte Kunden- und Lieferanten-Pflege", 3, false, false, errors);
        }

        /// <summary>
        /// Copies only the client-state keys present in bagFrom; keys missing there are left
        /// untouched in bagTo, so the target keeps its old values.
        /// </summary>
        public static void CopyClientInfos(ParameterBag bagFrom, ParameterBag bagTo)
        {
            if (bagFrom.ExistParameter("$uuid"))
                bagTo.StringValues["$uuid"] = bagFrom.StringValues["$uuid"];

            if (bagFrom.ExistParameter("IsDirty"))
                bagTo.ShortValues["IsDirty"] = bagFrom.ShortValues["IsDirty"];

            if (bagFrom.ExistParameter("IsTemporarySaved"))
                bagTo.ShortValues["IsTemporarySaved"] = bagFrom.ShortValues["IsTemporarySaved"];

            if (bagFrom.ExistParameter("IsSelected"))
                bagTo.ShortValues["IsSelected"] = bagFrom.ShortValues["IsSelected"];

            if (bagFrom.ExistParameter("IsDeleted"))
                bagTo.ShortValues["IsDeleted"] = bagFrom.ShortValues["IsDeleted"];
        }

        /// <summary>
        /// Resets keys that are present to an empty uuid or 0 and adds none that are missing.
        /// </summary>
        public static void ClearClientInfos(ParameterBag bag)
        {
            if (bag.ExistParameter("$uuid"))
                bag.StringValues["$uuid"] = "";

            if (bag.ExistParameter("IsDirty"))
                bag.ShortValues["IsDirty"] = 0;

            if (bag.ExistParameter("IsTemporarySaved"))
                bag.ShortValues["IsTemporarySaved"] = 0;

            if (bag.ExistParameter("IsSelected"))
                bag.ShortValues["IsSelected"] = 0;

            if (bag.ExistParameter("IsDeleted"))
                bag.ShortValues["IsDeleted"] = 0;
        }

        /// <summary>
        /// Gets the next counter value for abaTmpBelegeKontoArtikel with step 1, using the main
        /// device's real connection and passing its current transaction.
        /// </summary>
        public static int CreateErfassungsId(Mandant man)
        {
            return belnetor.Extensions.Data.DapperIntegration.GetTan(man.MainDevice.RealConnection(), man.Id, "abaTmpBelegeKontoArtikel", 1, man.MainDevice.RealTransaction());
        }

        /// <summary>
        /// A stored id of 0 counts as unset: a new id is created and stored, so repeated calls on
        /// the same document return the same value.
        /// </summary>
        public static int GetBelegErfassungsId(Mandant man, Beleg beleg)
        {
            var erfassungsId = 0;

            if (beleg.GarritixProperties == null)
                beleg.GarritixProperties = new ParameterBag();

            if (beleg.GarritixProperties.ExistParameter("belnetorErwKundLief_BelegKtoArtikelErfassungsId"))
                erfassungsId = beleg.GarritixProperties.IntegerValues["belnetorErwKundLief_BelegKtoArtikelErfassungsId"];

            if (erfassungsId != 0)
                return erfassungsId;

            erfassungsId = CreateErfassungsId(man);
            SetBelegErfassungsId(beleg, erfassungsId);
            return erfassungsId;
        }

        /// <summary>
        /// Relies on GetBelegErfassungsId, which already creates and stores an id when none is set;
        /// the branch below runs only when that call returns 0.
        /// </summary>
        public static void SetBelegErfassungsIdIfEmpty(Mandant man, Beleg beleg)
        {
            var erfassungsId = GetBelegErfassungsId(man, beleg);

            if (erfassungsId != 0)
                return;

            erfassungsId = CreateErfassungsId(man);
            SetBelegErfassungsId(beleg, erfassungsId);
        }

        /// <summary>
        /// Overwrites any stored id, including with 0, which GetBelegErfassungsId then treats as
        /// unset.
        /// </summary>
        public static void SetBelegErfassungsId(Beleg beleg, int erfassungsId)
        {
            if (beleg.GarritixProperties == null)
                beleg.GarritixProperties = new ParameterBag();


            beleg.GarritixProperties.IntegerValues["belnetorErwKundLief_BelegKtoArtikelErfassungsId"] = erfassungsId;
        }

        /// <summary>
        /// When the key is missing, an empty string is stored and returned, so the key exists after
        /// the first call.
        /// </summary>
        public static string GetBelegKontoArtikelIdText(Beleg beleg)
        {
            if (beleg.GarritixProperties == null)
                beleg.GarritixProperties = new ParameterBag();

            var paramName = "belnetorErwKundLief_KtoArtikelValidationIdText";
            if(beleg.GarritixProperties.ExistParameter(paramName))
                return beleg.GarritixProperties.StringValues[paramName];
            var temp = string.Empty;
            beleg.GarritixProperties.StringValues[paramName] = temp;
            return temp;
        }

        public static void SetBelegKontoArtikelIdText(Beleg beleg, string idList)
        {
            if (beleg.GarritixProperties == null)
                beleg.GarritixProperties = new ParameterBag();

            var paramName = "belnetorErwKundLief_KtoArtikelValidationIdText";

            beleg.GarritixProperties.StringValues[paramName] = idList;           
        }
    }
}
