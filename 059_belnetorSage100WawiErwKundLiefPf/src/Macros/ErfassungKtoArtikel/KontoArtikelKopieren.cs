/*
 * Copies an existing KontoArtikel record to a new one. It loads the record with ID_Alt, clones it
 * with CopyItem and replaces the key fields (KtoArt, Landgruppe, Land, account group and account,
 * article group range, article number, AuspraegungId) with the values passed in. A field is only
 * replaced when its string form differs from the copy's, ignoring case. The clone is written with
 * KontoArtikelData.Upsert and its Id is returned as _ID_Neu. A missing source record or any other
 * exception is logged and becomes a cancel with the exception message.
 */
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Data;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Entities;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Helper;
using belnetor.Sage100.Integration.Logging;
using System;
using Renlarex.OfficeLine.ControlCenter.Shared;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Core.Data;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.RealTimeData.Macros.ErfassungKtoArtikel
{
    public class KontoArtikelKopieren : MacroProcessBase
    {
        protected override string Name => "KontoArtikelKopieren";
        /// <summary>
        /// On success the result holds _Warnungen and _ID_Neu; the catch block returns the incoming
        /// parameters instead.
        /// </summary>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            // Try-Catch zur Fehlerbehandlung öffnen.
            try
            {
                // Verbindungsinformation zur OfficeLine-Datenbank holen
                OfficeLineConnectionInfo connectionInfo = OfficeLineConnectionInfo.GetConnectionInfo(this.Context);

                // Erfassungs-ID aus Aufruf holen
                int iD_Alt = Helper_VariablenZuweisung.ZuweisungVarInt(parameters, "ID_Alt");
                // This is read from the parameters but replaced below by the Id of the stored
                // copy, so its incoming value never reaches the result.
                int iD_Neu = Helper_VariablenZuweisung.ZuweisungVarInt(parameters, "ID_Neu");

                //KontoArtikel
                string p_KtoArt = Helper_VariablenZuweisung.ZuweisungVarString(parameters, "KtoArt");
                int? p_Landgruppe;
                string p_Landgruppe_string = parameters.TryGetItem("Landgruppe")?.Value;
                // An empty or missing Landgruppe or AuspraegungID gives null, not 0, and that null
                // is then compared and copied like any other value below.
                if (!string.IsNullOrEmpty(p_Landgruppe_string)) p_Landgruppe = Renlarex.Core.Tools.ConversionHelper.ToInt32(p_Landgruppe_string); else p_Landgruppe = null;
                string p_Land = Helper_VariablenZuweisung.ZuweisungVarString(parameters, "Land");
                // Both the _D and _K variants of group and account arrive here; only one pair is
                // used, chosen by KtoArt further down.
                string p_KtoGruppeD = Helper_VariablenZuweisung.ZuweisungVarString(parameters, "KtoGruppe_D");
                string p_KtoGruppeK = Helper_VariablenZuweisung.ZuweisungVarString(parameters, "KtoGruppe_K");
                string p_KtoD = Helper_VariablenZuweisung.ZuweisungVarString(parameters, "Kto_D");
                string p_KtoK = Helper_VariablenZuweisung.ZuweisungVarString(parameters, "Kto_K");
                string p_ArtikelgruppeVon = Helper_VariablenZuweisung.ZuweisungVarString(parameters, "ArtikelgruppeVon");
                string p_ArtikelgruppeBis = Helper_VariablenZuweisung.ZuweisungVarString(parameters, "ArtikelgruppeBis");
                string p_Artikelnummer = Helper_VariablenZuweisung.ZuweisungVarString(parameters, "Artikelnummer");
                int? p_AuspraegungId;
                string p_AuspraegungId_string = parameters.TryGetItem("AuspraegungID")?.Value;
                if (!string.IsNullOrEmpty(p_AuspraegungId_string)) p_AuspraegungId = Renlarex.Core.Tools.ConversionHelper.ToInt32(p_AuspraegungId_string); else p_AuspraegungId = null;
                string p_ArtikelVariante = Helper_VariablenZuweisung.ZuweisungVarString(parameters, "ArtikelVariante");

                string warnings = string.Empty;
                string message = string.Empty;

                // If no record exists for ID_Alt, the call aborts with error 25020 through the
                // catch block, so nothing is copied or stored.
                KontoArtikelItem item = KontoArtikelData.GetItem(this.Mandant, iD_Alt) ?? throw new OfficeLineException(25020, String.Format("Datensatz (ID={0} nicht gefunden.", iD_Alt));

                // All later changes go to the copy; fields that get no parameter here keep the
                // values CopyItem took from the source record.
                KontoArtikelItem newItem = item.CopyItem();

                // Each field is compared as a string ignoring case, so a change only in case keeps
                // the old value. For example, a stored Land "de" stays "de" when "DE" is passed.
                if (!string.Equals(ConversionHelper.ToString(newItem.KtoArt), ConversionHelper.ToString(p_KtoArt), StringComparison.InvariantCultureIgnoreCase)) newItem.KtoArt = p_KtoArt;
                if (!string.Equals(ConversionHelper.ToString(newItem.Landgruppe), ConversionHelper.ToString(p_Landgruppe), StringComparison.InvariantCultureIgnoreCase)) newItem.Landgruppe = p_Landgruppe;
                if (!string.Equals(ConversionHelper.ToString(newItem.Land), ConversionHelper.ToString(p_Land), StringComparison.InvariantCultureIgnoreCase)) newItem.Land = p_Land;
                // This check is exact and uses the parameter, not the copied field, so only "K"
                // selects the _K values; "k" or an empty KtoArt selects the _D values.
                if (p_KtoArt == "K")
                {
                    if (!string.Equals(ConversionHelper.ToString(newItem.KtoGruppe), ConversionHelper.ToString(p_KtoGruppeK), StringComparison.InvariantCultureIgnoreCase)) newItem.KtoGruppe = p_KtoGruppeK;
                    if (!string.Equals(ConversionHelper.ToString(newItem.Kto), ConversionHelper.ToString(p_KtoK), StringComparison.InvariantCultureIgnoreCase)) newItem.Kto = p_KtoK;
                }
                else
                {
                    if (!string.Equals(ConversionHelper.ToString(newItem.KtoGruppe), ConversionHelper.ToString(p_KtoGruppeD), StringComparison.InvariantCultureIgnoreCase)) newItem.KtoGruppe = p_KtoGruppeD;
                    if (!string.Equals(ConversionHelper.ToString(newItem.Kto), ConversionHelper.ToString(p_KtoD), StringComparison.InvariantCultureIgnoreCase)) newItem.Kto = p_KtoD;
                }
                if (!string.Equals(ConversionHelper.ToString(newItem.ArtikelgruppeVon), ConversionHelper.ToString(p_ArtikelgruppeVon), StringComparison.InvariantCultureIgnoreCase)) newItem.ArtikelgruppeVon = p_ArtikelgruppeVon;
                if (!string.Equals(ConversionHelper.ToString(newItem.ArtikelgruppeBis), ConversionHelper.ToString(p_ArtikelgruppeBis), StringComparison.InvariantCultureIgnoreCase)) newItem.ArtikelgruppeBis = p_ArtikelgruppeBis;
                if (!string.Equals(ConversionHelper.ToString(newItem.Artikelnummer), ConversionHelper.ToString(p_Artikelnummer), StringComparison.InvariantCultureIgnoreCase)) newItem.Artikelnummer = p_Artikelnummer;
                if (!string.Equals(ConversionHelper.ToString(newItem.AuspraegungId), ConversionHelper.ToString(p_AuspraegungId), StringComparison.InvariantCultureIgnoreCase)) newItem.AuspraegungId = p_AuspraegungId;

                // Upsert runs before the Id is read, so _ID_Neu reflects the Id the copy has after
                // storing.
                KontoArtikelData.Upsert(this.Mandant, newItem);

                iD_Neu = newItem.Id;

                //MessageNamedParameters übergeben
                NamedParameters ret = new NamedParameters();

                if (!string.IsNullOrWhiteSpace(warnings))
                {
                    ret.Add(new NamedParameter("_Warnungen", message, DataTypeSimple.varChar));
                    cancel = true;
                    cancelMessage = warnings;
                    return ret;
                }

                ret.Add(new NamedParameter("_Warnungen", message, DataTypeSimple.varChar));
                ret.Add(new NamedParameter("_ID_Neu", iD_Neu.ToString(), DataTypeSimple.varInt));
                cancel = false;
                cancelMessage = warnings;
                return ret;
            }
            catch (Exception ex)
            {
                // The error is logged and the call is cancelled with its message, and the input
                // parameters are returned unchanged.
                TraceLog.Logger.Error("Macroprocess '" + this.Name + "': " + ex.Message);
                TraceLog.LogException(ex);
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;

            }
        }

        protected override void Prepare() { }
    }
}
