using System;
using System.Linq;

using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;

using belnetor.OfficeLine.Wawi.abaTools;
using belnetor.Sage100.Integration.Pps;

using FA = Renlarex.OfficeLine.Pps.Fertigungsauftrag;

namespace belnetor.Sage100.Pps.Fremdfertigung
{
    /// <summary>
    /// Helpers of the outsourced-manufacturing builders: licence check, the production order of a purchase line and
    /// its disposition entry.
    /// </summary>
    public static class Tools
    {
        public static bool HatLizenzFremdfertigungErweitert(Mandant man, bool silentValidation, ApplicationStateInfo errors)
        {
            // the licence library (abaLicense) decides, as in the other modules' Security helpers
            object addIn = null;
            var licErrors = new LicErrorCollection();
            var license = belnetor.Sage100.Integration.Security.GetLicense(man, Constants.SecurityFremdfertigungErweitertAppId,
                Constants.SecurityFremdfertigungErweitertAppName, Constants.SecurityFremdfertigungErweitertRevision,
                Constants.SecurityFremdfertigungErweitertSupportsClient, Constants.SecurityFremdfertigungErweitertSupportsLight,
                silentValidation, errors);
            return license != null && license.bValidate(ref addIn, silentValidation, ref licErrors);
        }

        /// <summary>
        /// The production order of a purchase line: the one held on the line, else the one its "Fertigung" link
        /// refers to; null when there is none.
        /// </summary>
        public static FA.Beleg GetFaBeleg(Mandant man, BelegPosition belPos)
        {
            if (belPos.GARRITIXProperties.ExistParameter(Constants.FertigungsauftragParameterKey)
                && belPos.GARRITIXProperties.ObjectValues[Constants.FertigungsauftragParameterKey] is FA.Beleg faBeleg)
                return faBeleg;

            var verursacher = belPos.VerursacherCollection?.FirstOrDefault(v => v.VerursacherTyp == DispositionBedarfsverursacher.Fertigung);
            return verursacher == null ? null : FertigungsAuftragProvider.Get(man, verursacher.ReferenzHandle);
        }

        /// <summary>
        /// Writes the order's planned receipt of its article at the target end date into the disposition.
        /// </summary>
        public static void UpdateDispo(Mandant man, FA.Beleg faBeleg, string konto)
        {
            var del = man.MainDevice.GenericConnection.CreateSqlStringCommand("DELETE FROM ELBELORDispoArtikel WHERE Mandant = @man AND BelPosID = @id AND Type = @typ");
            del.AppendInParameter("man", typeof(short), man.Id);
            del.AppendInParameter("id", typeof(int), faBeleg.BelegHandle);
            del.AppendInParameter("typ", typeof(short), (short)DispositionBedarfsverursacher.Fertigung);
            del.ExecuteNonQuery();

            var ins = man.MainDevice.GenericConnection.CreateSqlStringCommand("INSERT INTO ELBELORDispoArtikel (Mandant, Artikelnummer, AuspraegungID, BelPosID, Type, Liefertermin, Menge) VALUES (@man, @art, @aus, @id, @typ, @termin, @menge)");
            ins.AppendInParameter("man", typeof(short), man.Id);
            ins.AppendInParameter("art", typeof(string), faBeleg.Artikelnummer);
            ins.AppendInParameter("aus", typeof(int), faBeleg.AuspraegungsHandle);
            ins.AppendInParameter("id", typeof(int), faBeleg.BelegHandle);
            ins.AppendInParameter("typ", typeof(short), (short)DispositionBedarfsverursacher.Fertigung);
            ins.AppendInParameter("termin", typeof(DateTime), faBeleg.SollEndtermin);
            ins.AppendInParameter("menge", typeof(decimal), faBeleg.Sollmenge);
            ins.ExecuteNonQuery();
        }
    }
}
