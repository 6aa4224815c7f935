/*
 * Runs as a macro process that checks a KontoArtikel entry before release. It reads the record
 * fields from the named parameters, requires a non-zero _KontoArtikelErfassungsId and builds a
 * KontoArtikelItem with its Selektivitaet. The _MethodName, together with Modus and the mode
 * record from KontoArtikelModusData, decides whether KontoArtikelHelper.ValidateFreigabe runs and
 * which value the overridden-records flag gets. A failed validation sets cancel and puts the
 * helper's text into cancelMessage, while a passing validation with text returns that text as
 * _Warnungen. Any exception is logged and becomes a cancel with the exception message.
 */
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Data;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Entities;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Helper;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Properties;
using System;
using Renlarex.OfficeLine.ControlCenter.Shared;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System.Collections.Generic;
using Renlarex.Core.Tools;
using Renlarex.Shared.RealTimeData.Common.Enumerations;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.RealTimeData.Macros.ErfassungKtoArtikel
{
    public class KontoArtikelCheckFreigabe : MacroProcessBase
    {
        protected override string Name => "KontoArtikelCheckFreigabe";
        /// <summary>
        /// On the normal path this returns a new parameter set holding only _Warnungen; the catch
        /// block instead returns the incoming parameters unchanged.
        /// </summary>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            // Variablen deklarieren
            string message = "";

            // Try-Catch zur Fehlerbehandlung öffnen.
            try
            {
                // Sage-Methode die den Macroprocess aufgerufen hat
                string methodeName = parameters.TryGetItem("_MethodName")?.Value?.FormatUnQuoted();

                //KontoArtikel
                bool p_isInsert = Helper_VariablenZuweisung.ZuweisungVarBool(parameters, "_IsRecordInsert");
                // The caller's value is only the starting point: when Modus is not 0, the override
                // cases below replace it from the mode record.
                bool p_uebersteuerteDatensaetzeUeberpruefen = Helper_VariablenZuweisung.ZuweisungVarBool(parameters, "_UebersteuerteDaten");
                bool p_addExplicitGesperrt = Helper_VariablenZuweisung.ZuweisungVarBool(parameters, "_AddExplicitGesperrt");
                int p_KontoArtikelAusprägungID = Helper_VariablenZuweisung.ZuweisungVarInt(parameters, "ID");
                string p_KtoArt = Helper_VariablenZuweisung.ZuweisungVarString(parameters, "KtoArt");
                int? p_Landgruppe;
                string p_Landgruppe_string = parameters.TryGetItem("Landgruppe")?.Value;
                // A missing or empty Landgruppe stays null instead of becoming 0, so "not given"
                // is kept apart from group 0.
                if (!string.IsNullOrEmpty(p_Landgruppe_string)) p_Landgruppe = Renlarex.Core.Tools.ConversionHelper.ToInt32(p_Landgruppe_string); else p_Landgruppe = null;
                string p_Land = Helper_VariablenZuweisung.ZuweisungVarString(parameters, "Land");
                string p_KtoGruppe = Helper_VariablenZuweisung.ZuweisungVarString(parameters, "KtoGruppe");
                string p_Kto = Helper_VariablenZuweisung.ZuweisungVarString(parameters, "Kto");
                string p_ArtikelgruppeVon = Helper_VariablenZuweisung.ZuweisungVarString(parameters, "ArtikelgruppeVon");
                string p_ArtikelgruppeBis = Helper_VariablenZuweisung.ZuweisungVarString(parameters, "ArtikelgruppeBis");
                string p_Artikelnummer = Helper_VariablenZuweisung.ZuweisungVarString(parameters, "Artikelnummer");
                int? p_AuspraegungId;
                string p_AuspraegungId_string = parameters.TryGetItem("AuspraegungID")?.Value;
                // AuspraegungID is handled the same way as Landgruppe: no value gives null.
                if (!string.IsNullOrEmpty(p_AuspraegungId_string)) p_AuspraegungId = Renlarex.Core.Tools.ConversionHelper.ToInt32(p_AuspraegungId_string); else p_AuspraegungId = null;
                string p_ArtikelVariante = Helper_VariablenZuweisung.ZuweisungVarString(parameters, "ArtikelVariante");
                short p_Modus = Helper_VariablenZuweisung.ZuweisungVarInt16(parameters, "Modus");
                bool? p_IfUnbefristet;
                string p_IfUnbefristet_string = parameters.TryGetItem("Unbefristet")?.Value;
                // This is parsed to a nullable here but stored with GetValueOrDefault below, so a
                // missing Unbefristet ends up as false.
                if (!string.IsNullOrEmpty(p_IfUnbefristet_string)) p_IfUnbefristet = Renlarex.Core.Tools.ConversionHelper.ToBoolean(p_IfUnbefristet_string); else p_IfUnbefristet = null;
                DateTime? p_DatumVon = Helper_VariablenZuweisung.ZuweisungVarDateTime(parameters, "DatumVon");
                // A null date becomes DateTime.MinValue through GetValueOrDefault before the
                // check, and any value IsValidDateTime rejects is stored as null.
                if (!DateTimeHelper.IsValidDateTime(p_DatumVon.GetValueOrDefault())) p_DatumVon = null;
                DateTime? p_DatumBis = Helper_VariablenZuweisung.ZuweisungVarDateTime(parameters, "DatumBis");
                if (!DateTimeHelper.IsValidDateTime(p_DatumBis.GetValueOrDefault())) p_DatumBis = null;
                bool p_AktivBisDatum = Helper_VariablenZuweisung.ZuweisungVarBool(parameters, "Aktiv");
                string p_Kommentar = Helper_VariablenZuweisung.ZuweisungVarString(parameters, "Kommentar");
                decimal p_LiefermengeMaximal = Helper_VariablenZuweisung.ZuweisungVarDecimal(parameters, "LiefermengeMaximal");

                // The capture id is checked in three steps with separate messages: parameter
                // missing, value empty, and value converting to 0. For example, "0" passes the
                // first two checks and fails the third.
                NamedParameter paramErfassungsId = parameters.TryGetItem("_KontoArtikelErfassungsId");
                if (paramErfassungsId == null)
                    throw new ApplicationException("Parameter '_KontoArtikelErfassungsId' nicht angegeben.");

                if (string.IsNullOrEmpty(paramErfassungsId.Value))
                    throw new ApplicationException("Parameter '_KontoArtikelErfassungsId' ist leer.");

                int erfassungsId = ConversionHelper.ToInt32(paramErfassungsId.Value);
                if (erfassungsId == 0)
                    throw new ApplicationException("Parameter '_KontoArtikelErfassungsId' ist 0.");

                string warnings = String.Empty;
                string validateResult = string.Empty;

                KontoArtikelItem item = new KontoArtikelItem
                {
                    Id = p_KontoArtikelAusprägungID,
                    Mandant = this.Mandant.Id,
                    KtoArt = p_KtoArt,
                    Landgruppe = p_Landgruppe,
                    Land = p_Land,
                    KtoGruppe = p_KtoGruppe,
                    Kto = p_Kto,
                    ArtikelgruppeVon = p_ArtikelgruppeVon,
                    ArtikelgruppeBis = p_ArtikelgruppeBis,
                    Artikelnummer = p_Artikelnummer,
                    AuspraegungId = p_AuspraegungId,
                    ArtikelVariante = p_ArtikelVariante,
                    Modus= p_Modus,
                    DatumVon= p_DatumVon,
                    DatumBis=p_DatumBis,
                    Unbefristet= p_IfUnbefristet.GetValueOrDefault(),
                    Aktiv= p_AktivBisDatum,
                    Kommentar= p_Kommentar,
                    LiefermengeMaximal= p_LiefermengeMaximal
                };

                // This is set after the initializer so that the calculation is called on the fully
                // filled item.
                item.Selektivitaet = item.CalculateSelektivitaet();

                // This runs for every method name and before the switch, so it has already
                // happened when a later check throws.
                TmpBelegeKontoArtikelData.SetBeendet(this.Mandant, erfassungsId);

                bool validateFreigabe = false;

                // A method name not listed here, or a null one, leaves validateFreigabe false, so
                // the macro returns an empty _Warnungen without validating.
                switch (methodeName)
                {
                    case "ValidateFreigabe":
                        // This case only rejects Modus 0; validateFreigabe stays false, so no
                        // ValidateFreigabe call follows from this branch.
                        if (p_Modus == 0)
                        {
                            throw new ApplicationException("'Modus' nicht angegeben oder kein Datansatz ausgewählt.");
                        }
                        break;
                    case "UebersteuerndeDatensaetze":
                    case "UebersteuerteDatensaetze":

                        // With a mode set, the mode record decides. ErfassungZulaessig true turns
                        // the overridden-records check off, any other value turns it on, and the
                        // Aktiv flag decides whether validation runs. For example, Modus 3 with
                        // ErfassungZulaessig true and Aktiv false skips validation entirely.
                        if (p_Modus != 0)
                        {
                            KontoArtikelModusItem modusItem = KontoArtikelModusData.GetItem(this.Mandant, p_Modus);
                            if (modusItem == null)
                            {
                                string messageModus = String.Format(Resources.Modus_X0_fuer_KontoArtikel_nicht_definiert, p_Modus);
                                // An unknown mode number aborts the call, and the catch block
                                // below turns it into a cancel with this text.
                                throw new OfficeLineException(25020, messageModus);
                            }

                            if (modusItem.ErfassungZulaessig == true)
                            {
                                p_uebersteuerteDatensaetzeUeberpruefen = false;
                            }
                            else
                            {
                                p_uebersteuerteDatensaetzeUeberpruefen = true;
                            }

                            validateFreigabe = p_AktivBisDatum;
                        }
                        else
                        {
                            // Without a mode, validation always runs and the caller's
                            // _UebersteuerteDaten flag is used unchanged.
                            validateFreigabe = true;
                        }
                        break;
                }

                if (validateFreigabe == true)
                {
                    // validateResult carries the helper's text in both outcomes: on false it
                    // becomes the cancel reason, and on true it is passed back as an informational
                    // _Warnungen.
                    bool result = KontoArtikelHelper.ValidateFreigabe(this.Mandant, erfassungsId, p_isInsert, item, p_uebersteuerteDatensaetzeUeberpruefen, p_addExplicitGesperrt, out validateResult);
                    if (result == false)
                    {
                        warnings = validateResult;
                    }
                    else
                    {
                        if (!string.IsNullOrEmpty(validateResult))
                            message = validateResult;
                    }
                }
                NamedParameters ret = new NamedParameters();
                // Only a failed validation fills warnings, so this is the branch that cancels.
                if (!string.IsNullOrWhiteSpace(warnings))
                {
                    ret.Add(new NamedParameter("_Warnungen", message, DataTypeSimple.varChar));
                    cancel = true;
                    cancelMessage = warnings;
                    return ret;
                }

                ret.Add(new NamedParameter("_Warnungen", message, DataTypeSimple.varChar));
                cancel = false;
                cancelMessage = warnings;
                return ret;
            }
            catch (Exception ex)
            {
                // The exception is logged and the call is cancelled with its message, and the
                // input parameters go back to the caller as they arrived.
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
