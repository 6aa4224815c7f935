using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Shared.Data;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.MacroProcess
{
    /// <summary>
    /// Erstellt für jede Charge im Stamm einen Eintrag für Sage Etiketten Chargenwechsel (abaDruckChargenwechsel)
    /// </summary>
    public class VersandeinheitenStammChargenwechselEtikettMacro : MacroProcessBase
    {
        #region Fields
        private static readonly Random ConnIdRandom = new Random();
        private static readonly object ConnIdRandomLock = new object();
        /// <summary>
        /// Objekt welche die RENROZO-Paletten API implementiert
        /// </summary>
        private PalettenManager _palettenManager;
        #endregion // Fields

        #region Properties
        
        /// <summary>
        /// Name des Makros
        /// </summary>
        protected override string Name
        {
            get { return "VersandeinheitenStammChargenwechselEtikettMacro"; }
        }
        #endregion // Properties

        #region Methods

        /// <summary>
        /// Führt das Makro aus
        /// </summary>
        /// <param name="parameters">Makro-Parameter</param>
        /// <param name="cancel">Flag, ob das Makro nicht ausgeführt werden soll</param>
        /// <param name="cancelMessage">Meldung, wenn der Vorgang nicht ausgeführt wurde</param>
        /// <returns>Ergebnis-Parameter</returns>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            long versandeinheit;                                    //VE
            short belegjahr;                                        //Belegjahr
            int connID;                                             //RandomZahl

            #region Parameter prüfen
            try
            {
                if (!parameters.Any(p => p.Name == "_ConnID"))
                {
                    throw new ArgumentNullException("_ConnID", "Parameter '_ConnID' nicht vorhanden.");
                }

                if (!parameters.Any(p => p.Name == "_Versandeinheit"))
                {
                    throw new ArgumentNullException("_Versandeinheit", "Parameter '_Versandeinheit' nicht vorhanden.");
                }

                if (!parameters.Any(p => p.Name == "_Belegjahr"))
                {
                    throw new ArgumentNullException("_Belegjahr", "Parameter '_Belegjahr' nicht vorhanden.");
                }

                // All three parameters must be present, but only these conversions decide whether
                // their values are usable; a non-numeric value throws here and ends up as the
                // cancel message.
                versandeinheit = Conversion.ToInt64(parameters.TryGetItem("_Versandeinheit").Value);
                belegjahr = Conversion.ToInt16(parameters.TryGetItem("_Belegjahr").Value);
                // The caller's _ConnID is read but then replaced by a random value, so the
                // incoming value has no effect on which rows are deleted or written.
                connID = Conversion.ToInt32(parameters.TryGetItem("_ConnID").Value);

                // mit random connID erstellen
                // Random.Next(1, int.MaxValue) draws from the whole positive range of the int ConnID
                // column with one shared generator, so two concurrent prints practically never draw
                // the same ConnID.
                lock (ConnIdRandomLock)
                    connID = ConnIdRandom.Next(1, int.MaxValue);


                // Must run before Prepare, which reads the pallet master through _palettenManager
                // and would otherwise hit a null reference.
                CreatePalettenManager(true);

                //Chargenwechsekl löschen
                this.DeleteChargenwechsel(this.Mandant, connID);

                // erstellen
                IEnumerable<DruckChargenwechsel> druckChargen =  Prepare(versandeinheit, belegjahr, -1, true, connID);
                                        
                //speichern
                SaveChargenwechsel(this.Mandant, druckChargen);
                // beim Parameter connID jetzt die neue RandomZahl speichern, damit im Drucklayout der Scan möglich ist
                parameters.TryGetItem("_ConnID").Value = connID.ToString();



                // Reached only after delete, build and insert all succeeded; any failure on the
                // way lands in the catch and sets cancel instead.
                cancel = false;
                cancelMessage = string.Empty;

                return parameters;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                cancel = true;
                cancelMessage = ex.Message;
                // Parameters are returned even on failure, so _ConnID may still hold the caller's
                // value while earlier rows for the new ConnID are already deleted.
                return parameters;
            }
            #endregion // Parameter prüfen
        }
        #endregion // Methods

        #region Protected Methods
        /// <summary>
        /// Daten für die Ausführung des Makros vorbereiten
        /// </summary>
        protected override void Prepare()
        {
            /******************************************************/
            /* In dieser Methode alle Daten vorbereiten, welche   */
            /* zur Ausführung des Makros erforderlich sind.       */
            /*                                                    */
            /* Der Zugriff z.B. auf das ArtikelSet soll nach      */
            /* Möglichkeit hier, bzw nur einmal im Makro erfolgen */
            /******************************************************/
        }
        #endregion // Protected Methods

        #region internal methods

        /// <summary>
        /// RENROZO-API Initialisieren
        /// </summary>
        /// <param name="silent">Kein Trackingsatz erstellen (für Stammdaten)</param>
        internal void CreatePalettenManager(bool silent)
        {
            // Initialisieren 
            var config = new BehaviorConfig
            {
                IgnoreWarnungen = false,
                IstMengePalettenAenderbar = true,
                PalettenLagerplatzAktualizieren = true,
                WithSplit = false
            };

            // This branch sets the value the initializer already set, so silent currently changes
            // nothing in the configuration.
            if (silent) // Individuelle Sage 100 Belege nicht ignorieren!
            {
                config.IgnoreWarnungen = false;
            }

            // Trackingsatz Meldung direkt mit Mitarbeiter erstellen
            _palettenManager = new PalettenManager(this.Mandant, config, this.Mandant.GetMitarbeiternummer(this.Mandant.Benutzer.Name), TrackingEventType.Drucken, "Versandeinheit-Stammdaten");
        }


        /// <summary>
        /// Erstellt eine Lsite von DruckChargenwechsel Objekten abhängig von den Inhalten Stamm und Charge
        /// </summary>
        /// <param name="versandeinheit">Versandeinheit die gedruckt werden soll</param>
        /// <param name="belegjahr">Belegjahr zur Versandeinheit</param>
        /// <param name="stID">wenn >= != -1 wird nur die Position mit dieser StID verwendet</param>
        /// <returns></returns>
        private IEnumerable<DruckChargenwechsel> Prepare(long versandeinheit, short belegjahr, int stID, bool checkNullMenge, int connID)
        {
            // Builds one label row per batch in position order and links each row to the following
            // batch; the last row gets no successor.
            try
            {
                var allChargen = new ChargenEintragCollection();        // Alle zugehörigen Chargen liste
                var druckChargen = new List<DruckChargenwechsel>();     // wird zurückgeliefert

                var ps = _palettenManager.GetPaletteStamm(versandeinheit, belegjahr);

                // Batches of all positions are flattened into one list, so a batch change is also
                // recorded across position boundaries.
                foreach (var pos in ps.Positionen)
                {
                    foreach (PalettePosChargeItem c in pos.Chargen)
                    {
                        //wenn stid übergben, nur übergebene stid verwenden
                        if (((stID >= 0) && (stID != c.StID))) continue;

                        // kann in Tests vorkommen, das Charge Menge = 0 ist => ignorieren
                        if (checkNullMenge && c.Menge <= 0) continue;                        

                        // Only Charge and Menge are carried over; further data reaches the label
                        // solely through the Bag values set below.
                        var ceCharge = new ChargenEintrag()
                        {
                            Charge = c.Charge,
                            Menge = c.Menge
                        };

                        // nach Chargeninfo schauen (ULD-Felder aktualisieren)

                        #region lese ChargeMeta zur charge

                        var chargeMeta = ChargeData.GetCharge(this.Mandant.MainDevice.RealConnection(), this.Mandant.MainDevice.RealTransaction(), this.Mandant.Id, pos.Artikelnummer, pos.AuspraegungID.GetValueOrDefault(), c.Charge);

                        var chargeExtern = string.Empty;

                        // lese ersten aus der PalettenStammpostion (h_talagercharge), sonst (wenn RENROZO4PaIfc2x präsent) wird aus der Charge h_lagercharge geholt. 
                        
                        if (c.UserDefinedFields.Any(p => p.Field == "USER_ChargeExtern"))
                        {
                            // A value on the pallet position takes precedence over the batch
                            // master, even when it is blank.
                            chargeExtern = ConversionHelper.ToString(c.UserDefinedFields["USER_ChargeExtern"].Value);
                        }
                        else
                        {
                            // Used only when the position has no such field; chargeMeta must then
                            // exist and carry USER_ChargeExtern, otherwise this line throws and
                            // the whole macro is canceled.
                            chargeExtern = ConversionHelper.ToString(chargeMeta.UserDefinedFields["USER_ChargeExtern"].Value);
                        }

                        // Blank values are not stored, so the label sees an absent key rather than
                        // an empty string.
                        if (!string.IsNullOrWhiteSpace(chargeExtern))
                        {
                            ceCharge.Bag.StringValues["USER_ChargeExtern"] = chargeExtern;
                        }

                        #endregion // lese ChargeMeta zur charge


                        allChargen.Add(ceCharge);
                    }
                }



                // erstellen List von DruckChargenwechsel

                for (int i = 0; i <= allChargen.Count - 1; i++)
                {
                    var thisCharge = allChargen[i];
                    // Stays null for the last entry, which therefore marks the end of the sequence
                    // on the label.
                    ChargenEintrag nextCharge = null;

                    // nächster Eintrag
                    if (!(i + 1 > allChargen.Count - 1))
                    {
                        nextCharge = allChargen[i + 1];
                    }

                    // Every row carries the same connID, which is how the delete step and the
                    // print layout find the rows of this run. Example: batches A, B, C give the
                    // pairs A→B, B→C, C→null.
                    var d = new DruckChargenwechsel(connID, versandeinheit, belegjahr, thisCharge, nextCharge);
                    

                    druckChargen.Add(d);
                }

                // An empty list results when the pallet has no batches or all were filtered out;
                // saving then writes nothing.
                return druckChargen;
                
            }
            catch (Exception)
            {
                throw;
            }
            
        }

        private void DeleteChargenwechsel(Mandant mandant, int connID)
        {
            try
            {              
                // Removes leftovers of a previous run that drew the same ConnID, so the layout
                // only shows rows of this run.
                string sql = $"DELETE FROM abaDruckChargenwechsel WHERE ConnID = @ConnID";

                mandant.MainDevice.Execute(sql, new { ConnID = connID });
            }
            catch (Exception ex)
            {
                Sage100.Integration.Logging.TraceLog.LogException(ex);
                // throw ex resets the stack trace; the original one exists only in the log entry
                // just written.
                throw ex;
            }
        }


        private void SaveChargenwechsel(Mandant mandant, IEnumerable<DruckChargenwechsel> druckChargenwechsel)
        {
            try
            {
                // The insert statement is built once from an empty instance and reused for every
                // row, so it depends only on the type's columns.
                string sql = SqlBuilder.GetSqlInsertString(new DruckChargenwechsel(), "abaDruckChargenwechsel", outputColumn: "ID");

                // Rows are inserted one by one without a surrounding transaction here; a failure
                // midway leaves the earlier rows in the table.
                druckChargenwechsel.ForEach(p => mandant.MainDevice.Execute(sql, p));
            }
            catch (Exception ex)
            {
                Sage100.Integration.Logging.TraceLog.LogException(ex);
                throw ex;
            }
        }
        #endregion // internal Methods
    }
}
