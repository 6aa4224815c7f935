/*
 * Handles the PrepareErfassungsId call of a macro process. It returns the caller's
 * _KontoArtikelErfassungsId, or a new one from BasicFunctions.CreateErfassungsId when the given
 * value converts to 0, together with an empty _Warnungen. Any other method name ends in a
 * NotImplementedException, which the catch block turns into a cancel carrying the exception text.
 */
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Data;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Helper;
using belnetor.Sage100.Integration.Logging;
using System;
using Renlarex.OfficeLine.ControlCenter.Shared;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System.Collections.Generic;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using System.Globalization;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.RealTimeData.Macros.ErfassungKtoArtikel
{
    public class KontoArtikelErfassungFunctions : MacroProcessBase
    {
        protected override string Name => "KontoArtikelErfassungFunctions";

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            // Try-Catch zur Fehlerbehandlung öffnen.
            try
            {
                // Verbindungsinformation zur OfficeLine-Datenbank holen
                OfficeLineConnectionInfo connectionInfo = OfficeLineConnectionInfo.GetConnectionInfo(this.Context);

                // Sage-Methode die den Macroprocess aufgerufen hat
                NamedParameter paramMethodeName = parameters.TryGetItem("_MethodName");

                // A missing _MethodName gives null here and falls through to the
                // NotImplementedException below.
                switch (paramMethodeName?.Value)
                {
                    case "PrepareErfassungsId":
                        // Erfassungs-ID aus Aufruf holen
                        NamedParameter paramErfassungId = parameters.TryGetItem("_KontoArtikelErfassungsId");
                        int erfassungId = 0;
                        // Only a missing parameter is an error; a present one whose value converts
                        // to 0 triggers creation of a new id.
                        if (paramErfassungId == null)
                            throw new ApplicationException("Parameter '_KontoArtikelErfassungsId' nicht angegeben.");

                        // Parameter vorbereiten
                        erfassungId = ConversionHelper.ToInt32(paramErfassungId.Value);
                        if (erfassungId == 0)
                        {
                            // For example, a caller passing "0" gets back a newly created id,
                            // while a caller passing 17 gets 17 back unchanged.
                            erfassungId = BasicFunctions.CreateErfassungsId(this.Mandant);
                        }

                        // Warnung istialisieren
                        string message = string.Empty;
                        string warnings = String.Empty;

                        //MessageNamedParameters übergeben
                        NamedParameters ret = new NamedParameters();
                        ret.Add(new NamedParameter("_Warnungen", message, DataTypeSimple.varChar));

                        if (!string.IsNullOrWhiteSpace(warnings))
                        {
                            cancel = true;
                            cancelMessage = warnings;
                            return ret;
                        }

                        // The id is removed from the incoming parameters and returned in ret as an
                        // invariant-culture number string, so the result holds the id now in use.
                        if (paramErfassungId != null)
                            parameters.Remove("_KontoArtikelErfassungsId");
                        ret.Add(new NamedParameter("_KontoArtikelErfassungsId", erfassungId.ToString(CultureInfo.InvariantCulture), DataTypeSimple.varInt));

                        cancel = false;
                        cancelMessage = warnings;
                        return ret;
                }

                TraceLog.LogVerbose("MacroProcess.Execute '" + Name + "'");
                // With a null method name the message shows empty quotes, because concatenating
                // null adds nothing.
                throw new NotImplementedException("Die Methode '" + paramMethodeName?.Value + "' ist nicht implementiert.");
            }
            catch (Exception ex)
            {
                // The error is logged and the call is cancelled with its message, and the input
                // parameters are returned as they arrived.
                TraceLog.Logger.Error("Macroprocess '" + Name + "': " + ex.Message);
                TraceLog.LogException(ex);
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        protected override void Prepare() { }
    }
}
