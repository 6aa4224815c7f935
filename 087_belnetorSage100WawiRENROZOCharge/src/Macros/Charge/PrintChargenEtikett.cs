/*
 * Handles a batch-label print job in two calls. Without a "_DruckJobID" it fills unset report,
 * printer, label count and preview values from Mandant properties, saves a new job entry for the
 * article, variant and batch, and returns these settings together with the new job ID. With a job
 * ID it ends that job once "_IstGedruckt" is true. Both paths return "_DruckJobID" and
 * "_Warnungen", and an exception cancels the call with its message.
 */
namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Macros.Charge
{
   using System;
   using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
   using belnetor.RENROZO;
   using Renlarex.Shared.RealTimeData.Common;
   using Renlarex.OfficeLine.Shared;
   using Renlarex.Core.Tools;
   using belnetor.RENROZO.Chargen;
   using Renlarex.Shared.RealTimeData.Common.Enumerations;
   using belnetor.Sage100.Wawi.RENROZO.Chargen.Properties;
   using Sage100.Integration.Data;

   public class PrintChargenEtikett : MacroProcessBase
   { 
        #region Constants

        /// <summary>
        /// Mandant property IDs passed to PropertyManager.GetValue, used only as fallbacks for
        /// values the caller left unset.
        /// </summary>
        private const int ParameterIDChargeVorschauVorDruck = 250203800;
        private const int ParameterIDChargeDruckerLaser = 250203801;
        private const int ParameterIDChargeEtikettenreport = 250203802;
        private const int ParameterIDChargeAnzahlEtiketten = 250203803;

        #endregion

        #region Properties

        protected override string Name => "PrintChargenEtikett";

        #endregion

        #region Methods

        protected override NamedParameters Execute(Renlarex.Shared.RealTimeData.Common.NamedParameters parameters, ref bool cancel, ref string cancelMessage)
      {
         Integration.Logging.TraceLog.LogVerbose($"MacroProcess.Execute '{Name}'");

         var result = new NamedParameters();
         try
         {
            cancel = false;
            cancelMessage = string.Empty;
            var artikelnummer = parameters.TryGetItem("_Artikelnummer")?.Value?.FormatUnQuoted();
            var charge = parameters.TryGetItem("_Charge")?.Value?.FormatUnQuoted();
            var auspraegungID = ConversionHelper.ToString(parameters.TryGetItem("_AuspraegungID")?.Value);
            var auspraegung = 0;
            // Missing or blank numeric parameters stay 0; for the job ID, 0 is the case that
            // creates a new job.
            if (!string.IsNullOrWhiteSpace(auspraegungID)) auspraegung = auspraegungID.ToInt32();

            var druckJobID = ConversionHelper.ToString(parameters.TryGetItem("_DruckJobID")?.Value);
            var job = 0;
            if (!string.IsNullOrWhiteSpace(druckJobID)) job = druckJobID.ToInt32();

            var bericht = parameters.TryGetItem("_Bericht")?.Value?.FormatUnQuoted();
            var drucker = parameters.TryGetItem("_Drucker")?.Value?.FormatUnQuoted();
            var anzEtik = ConversionHelper.ToString(parameters.TryGetItem("_AnzahlEtiketten")?.Value);
            short anzahlEtiketten = 0;
            if (!string.IsNullOrWhiteSpace(anzEtik)) anzahlEtiketten = anzEtik.ToInt16();

            var vorschau = (parameters.TryGetItem("_MitDruckVorschau")?.Value?.FormatUnQuoted()).ToBoolean();
            var gedruckt = (parameters.TryGetItem("_IstGedruckt")?.Value?.FormatUnQuoted()).ToBoolean();
            var warnungen = string.Empty;
            var errors = string.Empty;
            // No job yet, so the label job is set up and saved.
            if (0 == job)
            {
               // ermittle die Laserdrucker-Parameter
               if (string.IsNullOrEmpty(bericht))
                  bericht = ConversionHelper.ToString(Mandant.PropertyManager.GetValue(ParameterIDChargeEtikettenreport, string.Empty));
               if (string.IsNullOrEmpty(drucker))
                  drucker = ConversionHelper.ToString(Mandant.PropertyManager.GetValue(ParameterIDChargeDruckerLaser, string.Empty));
               // A count of 0 counts as unset, so a caller cannot ask for zero labels and override
               // the property.
               if (0 == anzahlEtiketten)
                  anzahlEtiketten = Mandant.PropertyManager.GetValue(ParameterIDChargeAnzahlEtiketten, string.Empty).ToInt16();
               // An explicit false from the caller looks the same as a missing flag, so the
               // property value takes over, e.g. caller false with property true gives a preview.
               if (false == vorschau)
                  vorschau = Mandant.PropertyManager.GetValue(ParameterIDChargeVorschauVorDruck, string.Empty).ToBoolean();

               // lege einen Eintrag in der Liste der zu druckenden Etiketten an
               var item = new ChargeSerienNrDruckItem(0,
                                                      Mandant.Id,
                                                      artikelnummer,
                                                      auspraegung,
                                                      charge,
                                                      "C", // C=Chargennummer
                                                      drucker,
                                                      bericht,
                                                      anzahlEtiketten,
                                                      vorschau);

               // Saved in the Mandant's current connection and transaction; job is then taken from
               // item.ID so the caller can pass it back later.
               ChargeSerienNrDruckData.Save(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), item);
               job = item.ID;

               // gebe die Angaben für den direkten Druck ohne Voransicht zurück
               result.Add(new NamedParameter("_Bericht", bericht, DataTypeSimple.String));
               result.Add(new NamedParameter("_Drucker", drucker, DataTypeSimple.String));
               result.Add(new NamedParameter("_AnzahlEtiketten", anzahlEtiketten.ToString(), DataTypeSimple.Integer));
               result.Add(new NamedParameter("_MitDruckVorschau", vorschau.ToString(true), DataTypeSimple.Integer));
            }
            else
            {
               // With an existing job, nothing happens unless the caller reports it as printed; in
               // both cases the same job ID is returned.
               if (gedruckt)
                  // beende den Druckjob mit Ende-Datum/Uhrzeit
                  ChargeSerienNrDruckData.DruckJobBeenden(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), job);
            }

            if (false == string.IsNullOrWhiteSpace(errors))
            {
               // ein schwerer Fehler ist aufgetreten
               result.Add(new NamedParameter("_Warnungen", warnungen, DataTypeSimple.String));

               cancel = true;
               cancelMessage = errors;
               return result;
            }

            // die ID des DruckJobs zurückgeben
            result.Add(new NamedParameter("_DruckJobID", job.ToString(), DataTypeSimple.Integer));
            result.Add(new NamedParameter("_Warnungen", warnungen, DataTypeSimple.String));

            return result;
         }
         catch (Exception ex)
         {
            // The log holds the full exception, while the caller gets only its message through
            // cancelMessage.
            Integration.Logging.TraceLog.LogException(ex);
            cancel = true;
            cancelMessage = ex.Message;
            return result;
         }
      }

      protected override void Prepare()
      {
      }

        #endregion
   }
}
