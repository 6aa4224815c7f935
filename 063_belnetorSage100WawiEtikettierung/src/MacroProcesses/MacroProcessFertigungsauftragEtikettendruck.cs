/*
 * Handles the macro calls for label printing on production orders. Execute picks one of three
 * handlers by the METHODE parameter, and each handler reads its inputs from and writes its results
 * into the same NamedParameters. The prepare handler turns client properties, read by numeric id,
 * into three "TRUE"/"FALSE" flags. The two print handlers load the production order document by
 * _BELID, create an EtikettenDruckManager in production order label mode, and return the report,
 * printer, connection id and print job id. A print handler raises cancel when the manager has no
 * connection id or print job id above zero, and any exception is logged, rethrown and turned by
 * Execute into a cancel with its message.
 */
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Etikettierung.BusinessLogic;
using belnetor.Sage100.Wawi.Etikettierung.Data;
using belnetor.Sage100.Wawi.Etikettierung.Entities;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Data.Devices.Main;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.Wawi.Etikettierung;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Data;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.MacroProcesses
{
    /// <summary>
    /// DE: MacroProcess MacroProcessFertigungsauftragEtikettendruck
    /// </summary>
    public class MacroProcessFertigungsauftragEtikettendruck : MacroProcessBase
    {
        protected override string Name => nameof(MacroProcessFertigungsauftragEtikettendruck);

        /// <summary>
        /// Each branch traces the chosen method before calling it, and an unknown method returns
        /// the parameters unchanged. On success only cancelMessage is cleared, so a cancel set by a
        /// print handler reaches the caller. An exception sets cancel and uses the exception
        /// message, and the parameters are returned instead of thrown.
        /// </summary>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // IMPORTANT NOTE: Always extend existing macros (this won't result in a build error within the macro) - never create a new one for extensions
                System.String _method = parameters.TryGetItem(CommonParameters.METHODE).Value.AsString();

                switch (_method)
                {
                    case FertigungsauftragEtikettendruckMethods.FertigungsauftragEtikettendruckPrepare:
                        TraceLog.LogVerbose("CALL " + Name + " Execute::_Method:=FertigungsauftragEtikettendruckPrepare");
                        parameters = FertigungsauftragEtikettendruckPrepare(parameters, ref cancel, ref cancelMessage);
                        break;
                    case FertigungsauftragEtikettendruckMethods.FertigungsauftragEtikettendruckPreparePrintBeleg:
                        TraceLog.LogVerbose("CALL " + Name + " Execute::_Method:=FertigungsauftragEtikettendruckPreparePrintBeleg");
                        parameters = FertigungsauftragEtikettendruckPreparePrintBeleg(parameters, ref cancel, ref cancelMessage);
                        break;
                    case FertigungsauftragEtikettendruckMethods.FertigungsauftragEtikettendruckPreparePrintPositionen:
                        TraceLog.LogVerbose("CALL " + Name + " Execute::_Method:=FertigungsauftragEtikettendruckPreparePrintPositionen");
                        parameters = FertigungsauftragEtikettendruckPreparePrintPositionen(parameters, ref cancel, ref cancelMessage);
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
        /// Nothing to prepare, because the handlers do all the work.
        /// </summary>
        protected override void Prepare() { }
        /// <summary>
        /// Works out the three dialog flags for production order label printing and returns them in
        /// the parameter entries they were read from.
        /// </summary>
        private NamedParameters FertigungsauftragEtikettendruckPrepare(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            TraceLog.LogVerbose("BEGIN " + Name + " FertigungsauftragEtikettendruckPrepare");
            try
            {
                bool _anzahlEtikettenAenderbar = parameters.TryGetItem(CommonParameters._ANZAHLETIKETTENAENDERBAR).Value.AsBoolean();
                bool _ohneNachDrucken = parameters.TryGetItem(CommonParameters._OHNENACHFRAGEDRUCKEN).Value.AsBoolean();
                bool _nurFertigartikelDrucken = parameters.TryGetItem(CommonParameters._NURFERTIGARTIKELDRUCKEN).Value.AsBoolean();

                // All three results are taken from client properties, each addressed by its
                // numeric id, so they depend on the client settings.
                _anzahlEtikettenAenderbar = ConversionHelper.ToBoolean(Mandant.PropertyManager.GetValue(250200323));
                _ohneNachDrucken = ConversionHelper.ToBoolean(Mandant.PropertyManager.GetValue(250200322));
                EtikettendruckModusPPS _etikettenModusDruck = (EtikettendruckModusPPS)ConversionHelper.ToInt32(Mandant.PropertyManager.GetValue(250200327));
                // Only the mode NurAbfallartikel clears the flag. Every other mode value,
                // including one outside the enum after the cast, sets it to TRUE.
                if (_etikettenModusDruck == EtikettendruckModusPPS.NurAbfallartikel) _nurFertigartikelDrucken = false; else _nurFertigartikelDrucken = true;

                // Written back as the strings "TRUE" or "FALSE" into the entries they came from.
                if (_anzahlEtikettenAenderbar) parameters.TryGetItem(CommonParameters._ANZAHLETIKETTENAENDERBAR).Value = "TRUE"; else parameters.TryGetItem(CommonParameters._ANZAHLETIKETTENAENDERBAR).Value = "FALSE";
                if (_ohneNachDrucken) parameters.TryGetItem(CommonParameters._OHNENACHFRAGEDRUCKEN).Value = "TRUE"; else parameters.TryGetItem(CommonParameters._OHNENACHFRAGEDRUCKEN).Value = "FALSE";
                if (_nurFertigartikelDrucken) parameters.TryGetItem(CommonParameters._NURFERTIGARTIKELDRUCKEN).Value = "TRUE"; else parameters.TryGetItem(CommonParameters._NURFERTIGARTIKELDRUCKEN).Value = "FALSE";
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
        /// Prepares a print job for a whole production order document. The label mode property
        /// decides whether article labels are prepared, using the same mapping as the prepare
        /// handler: NurAbfallartikel gives false, and anything else gives true.
        /// </summary>
        private NamedParameters FertigungsauftragEtikettendruckPreparePrintBeleg(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            TraceLog.LogVerbose("BEGIN " + Name + " FertigungsauftragEtikettendruckPreparePrint");
            try
            {
                bool _artikelEtikettenModus = true;
                EtikettendruckModusPPS _etikettenModusDruck = (EtikettendruckModusPPS)ConversionHelper.ToInt32(Mandant.PropertyManager.GetValue(250200327));
                if (_etikettenModusDruck == EtikettendruckModusPPS.NurAbfallartikel) _artikelEtikettenModus = false; else _artikelEtikettenModus = true;
                int belId = parameters.TryGetItem(CommonParameters._BELID).Value.AsInt32();

                Beleg _faBeleg = new Beleg(Mandant);
                // Loads the production order document by its id; PrepareFaBeleg takes the loaded
                // document as input.
                _faBeleg.Load(ConversionHelper.ToInt32(belId), true);

                // The manager is bound to the client, the current user's name and production order
                // label mode. PrepareFaBeleg then fills the connection id, print job and label
                // list that are read below.
                EtikettenDruckManager _etikettenDruckManager = new EtikettenDruckManager(Mandant, Mandant.Benutzer.Name, EtikettModes.FertigungsauftragEtikett, false);
                _etikettenDruckManager.PrepareFaBeleg(Mandant, _faBeleg, _artikelEtikettenModus, EtikettModes.FertigungsauftragEtikett);
                // Either id at zero or below raises cancel, but the outputs are still written, and
                // Execute leaves cancel as set here.
                if (!(_etikettenDruckManager.ConnId > 0)) cancel = true;
                if (!(_etikettenDruckManager.DruckJob.Id > 0)) cancel = true;
                // Report and printer are taken from the first entry of DruckEtiketten only.
                parameters.TryGetItem(CommonParameters._BERICHT).Value = ConversionHelper.ToString(_etikettenDruckManager.DruckEtiketten[0].BerichtName);
                parameters.TryGetItem(CommonParameters._DRUCKER).Value = ConversionHelper.ToString(_etikettenDruckManager.DruckEtiketten[0].DruckerName);
                parameters.TryGetItem(CommonParameters._CONNID).Value = ConversionHelper.ToString(_etikettenDruckManager.ConnId);
                parameters.TryGetItem(CommonParameters._DRUCKJOBID).Value = ConversionHelper.ToString(_etikettenDruckManager.DruckJob.Id);
                cancelMessage = string.Empty;
                return parameters;
            }
            catch (Exception ex)
            {
                // Cancel is set here as well as in Execute, then the exception is logged and
                // rethrown.
                cancel = true;
                TraceLog.LogException(ex);
                throw ex;
            }
        }
        /// <summary>
        /// Returns the report, printer, connection id and print job id for a production order, read
        /// from a newly created EtikettenDruckManager in production order label mode. It uses the
        /// same cancel rules as the document handler.
        /// </summary>
        private NamedParameters FertigungsauftragEtikettendruckPreparePrintPositionen(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            TraceLog.LogVerbose("BEGIN " + Name + " FertigungsauftragEtikettendruckPreparePrint");
            try
            {
                int belId = parameters.TryGetItem(CommonParameters._BELID).Value.AsInt32();
                Beleg _faBeleg = new Beleg(Mandant);
                _faBeleg.Load(ConversionHelper.ToInt32(belId), true);

                EtikettenDruckManager _etikettenDruckManager = new EtikettenDruckManager(Mandant, Mandant.Benutzer.Name, EtikettModes.FertigungsauftragEtikett, false);

                // Either id at zero or below raises cancel, and the parameter entries below are
                // written regardless.
                if (!(_etikettenDruckManager.ConnId > 0)) cancel = true;
                if (!(_etikettenDruckManager.DruckJob.Id > 0)) cancel = true;
                // The values come from the first DruckEtiketten entry and are converted to strings
                // with ConversionHelper.
                parameters.TryGetItem(CommonParameters._BERICHT).Value = ConversionHelper.ToString(_etikettenDruckManager.DruckEtiketten[0].BerichtName);
                parameters.TryGetItem(CommonParameters._DRUCKER).Value = ConversionHelper.ToString(_etikettenDruckManager.DruckEtiketten[0].DruckerName);
                parameters.TryGetItem(CommonParameters._CONNID).Value = ConversionHelper.ToString(_etikettenDruckManager.ConnId);
                parameters.TryGetItem(CommonParameters._DRUCKJOBID).Value = ConversionHelper.ToString(_etikettenDruckManager.DruckJob.Id);
                cancelMessage = string.Empty;
                return parameters;
            }
            catch (Exception ex)
            {
                // Logged here and rethrown, and Execute then turns the exception into a cancel
                // with its message.
                cancel = true;
                TraceLog.LogException(ex);
                throw ex;
            }
        }
    }
}
