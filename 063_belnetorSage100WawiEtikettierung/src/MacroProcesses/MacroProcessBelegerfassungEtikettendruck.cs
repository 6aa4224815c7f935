/*
 * Serves a macro call during document entry that decides which label prints apply to a document
 * and stores how many labels to print. Execute reads the method name from the parameter set and
 * hands the same NamedParameters to one of two handlers, which read their inputs from it and write
 * their results back into it. The prepare handler combines the document type's user-defined
 * fields, client properties looked up by numeric id and, for address labels, the account's own
 * user field, then returns four flags as "TRUE" or "FALSE" strings. The save handler passes the
 * connection id, print job ids and count to EtikettenDruckData.SaveAnzahl on the client's current
 * connection and transaction. Handler exceptions are logged, rethrown and turned by Execute into a
 * cancel with the exception message.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Etikettierung.BusinessLogic;
using belnetor.Sage100.Wawi.Etikettierung.Data;
using belnetor.Sage100.Wawi.Etikettierung.Entities;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.Wawi.Etikettierung;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Data;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.MacroProcesses
{
    /// <summary>
    /// DE: MacroProcess MacroProcessBelegerfassungEtikettendruck
    /// </summary>
    public class MacroProcessBelegerfassungEtikettendruck : MacroProcessBase
    {
        /// <summary>
        /// Name is used in the trace messages the handlers write.
        /// </summary>
        protected override string Name => nameof(MacroProcessBelegerfassungEtikettendruck);

        /// <summary>
        /// Dispatches on the METHODE parameter, and an unknown method returns the parameters
        /// untouched. On success only cancelMessage is cleared, so a cancel set by a handler is
        /// kept. Any exception sets cancel to true, puts the exception message into cancelMessage
        /// and still returns the parameter set instead of throwing.
        /// </summary>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // IMPORTANT NOTE: Always extend existing macros (this won't result in a build error within the macro) - never create a new one for extensions
                string _method = parameters.TryGetItem(CommonParameters.METHODE).Value.AsString();
                switch (_method)
                {
                    case CommonMethods.BelegerfassungEtikettendruckPrepare:
                        parameters = BelegerfassungEtikettendruckPrepare(parameters, ref cancel, ref cancelMessage);
                        break;
                    case CommonMethods.BelegerfassungEtikettendruckSaveAnzahl:
                        parameters = BelegerfassungEtikettendruckSaveAnzahl(parameters, ref cancel, ref cancelMessage);
                        break;
                    default:
                        break;
                }
                cancelMessage = string.Empty;
                return parameters;
            }
            catch (Exception ex)
            {
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        /// <summary>
        /// No preparation is needed, because all work happens in Execute.
        /// </summary>
        protected override void Prepare() { }

        /// <summary>
        /// Decides the four label flags for the document being entered. The incoming parameter
        /// values are only the starting point: for purchase (EK) and sales (VK) documents they are
        /// replaced by the document type's fields and by client properties. For any other
        /// Erfassungsart they pass through unchanged except for the address check below.
        /// </summary>
        private NamedParameters BelegerfassungEtikettendruckPrepare(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            TraceLog.LogVerbose("BEGIN " + Name + " BelegerfassungEtikettendruckPrepare");
            try
            {
                // The integer parameter is cast straight to Erfassungsart, so a value outside the
                // enum matches neither branch.
                Erfassungsart erfAssart = (Erfassungsart)parameters.TryGetItem(CommonParameters._ERFASSUNGSART).Value.AsInt32();
                string belegKennzeichen = parameters.TryGetItem(CommonParameters._BELEGKENNZEICHEN).Value.AsString();
                bool _anzahlEtikettenAenderbar = parameters.TryGetItem(CommonParameters._ANZAHLETIKETTENAENDERBAR).Value.AsBoolean();
                bool _ohneNachDrucken = parameters.TryGetItem(CommonParameters._OHNENACHFRAGEDRUCKEN).Value.AsBoolean();
                bool _artikelDrucken = parameters.TryGetItem(CommonParameters._ARTIKELETIKETTENDRUCKEN).Value.AsBoolean();
                bool _adressDrucken = parameters.TryGetItem(CommonParameters._ADRESSETIKETTENDRUCKEN).Value.AsBoolean();
                string strA0Konto = parameters.TryGetItem(CommonParameters._A0KONTO).Value.AsString();

                if (erfAssart == Erfassungsart.EK_Beleg)
                {
                    // The article and address label flags come from the purchase document type's
                    // user-defined fields. The two client properties decide the values stored as
                    // editable count and as printing without asking.
                    EKBelegartenItem _ekBelegArt = Mandant.MainDevice.Entities.EKBelegarten.GetItem(belegKennzeichen, true);
                    _artikelDrucken = ConversionHelper.ToBoolean(_ekBelegArt.UserDefinedFields[CommonConstants._UserMitEtikettierung].Value);
                    _adressDrucken = ConversionHelper.ToBoolean(_ekBelegArt.UserDefinedFields[CommonConstants._UserMitPostetikett].Value);

                    _anzahlEtikettenAenderbar = ConversionHelper.ToBoolean(Mandant.PropertyManager.GetValue(250200308));
                    _ohneNachDrucken = ConversionHelper.ToBoolean(Mandant.PropertyManager.GetValue(250200309));
                }
                else if (erfAssart == Erfassungsart.VK_Beleg)
                {
                    // Same lookup as the purchase branch, but on the sales document types and with
                    // their own property ids.
                    VKBelegartenItem _vkBelegArt = Mandant.MainDevice.Entities.VKBelegarten.GetItem(belegKennzeichen, true);
                    _artikelDrucken = ConversionHelper.ToBoolean(_vkBelegArt.UserDefinedFields[CommonConstants._UserMitEtikettierung].Value);
                    _adressDrucken = ConversionHelper.ToBoolean(_vkBelegArt.UserDefinedFields[CommonConstants._UserMitPostetikett].Value);

                    _anzahlEtikettenAenderbar = ConversionHelper.ToBoolean(Mandant.PropertyManager.GetValue(250200307));
                    _ohneNachDrucken = ConversionHelper.ToBoolean(Mandant.PropertyManager.GetValue(250200310));
                }
                // The address flag is narrowed by the account's user field, so both must be set.
                // For example, document type yes and account no gives FALSE. If the document type
                // already says no, the account is not read.
                if (_adressDrucken)
                {
                    _adressDrucken = ConversionHelper.ToBoolean(Mandant.MainDevice.Entities.Kontokorrent.GetItem(strA0Konto, Mandant.Id).UserDefinedFields[CommonConstants._UserMitPostEtikett].Value);
                }
                // The results go back into the same parameter entries as the strings "TRUE" or
                // "FALSE", which is how the caller receives them.
                if (_anzahlEtikettenAenderbar) parameters.TryGetItem(CommonParameters._ANZAHLETIKETTENAENDERBAR).Value = "TRUE"; else parameters.TryGetItem(CommonParameters._ANZAHLETIKETTENAENDERBAR).Value = "FALSE";
                if (_ohneNachDrucken) parameters.TryGetItem(CommonParameters._OHNENACHFRAGEDRUCKEN).Value = "TRUE"; else parameters.TryGetItem(CommonParameters._OHNENACHFRAGEDRUCKEN).Value = "FALSE";
                if (_artikelDrucken) parameters.TryGetItem(CommonParameters._ARTIKELETIKETTENDRUCKEN).Value = "TRUE"; else parameters.TryGetItem(CommonParameters._ARTIKELETIKETTENDRUCKEN).Value = "FALSE";
                if (_adressDrucken) parameters.TryGetItem(CommonParameters._ADRESSETIKETTENDRUCKEN).Value = "TRUE"; else parameters.TryGetItem(CommonParameters._ADRESSETIKETTENDRUCKEN).Value = "FALSE";

                cancel = false;
                cancelMessage = string.Empty;
                return parameters;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw ex;
            }
        }
        /// <summary>
        /// Stores the label count chosen for one print job entry. All four values are read as
        /// integers from the parameters. SaveAnzahl takes the client id between the job id and the
        /// count, with the sub id last.
        /// </summary>
        private NamedParameters BelegerfassungEtikettendruckSaveAnzahl(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {

            try
            {
                int _connid = parameters.TryGetItem(CommonParameters._CONNID).Value.AsInt32();
                int _druckjobid = parameters.TryGetItem(CommonParameters._DRUCKJOBID).Value.AsInt32();
                int _druckjobsubid = parameters.TryGetItem(CommonParameters._DRUCKJOBSUBID).Value.AsInt32();
                int _anzahl = parameters.TryGetItem(CommonParameters._ANZAHL).Value.AsInt32();
                // Runs on the client's live connection and transaction, so the write belongs to
                // whatever transaction is currently open.
                EtikettenDruckData.SaveAnzahl(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), _connid, _druckjobid, Mandant.Id, _anzahl, _druckjobsubid);
                cancel = false;
                cancelMessage = string.Empty;
                return parameters;
            }
            catch (Exception ex)
            {
                // Logged here, then rethrown so that Execute can report it as a cancel.
                TraceLog.LogException(ex);
                throw ex;
            }
        }
    }
}
