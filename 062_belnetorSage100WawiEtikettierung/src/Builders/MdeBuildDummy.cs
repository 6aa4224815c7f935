/*
 * Extends a base MDE builder so that processing a captured MDE document also prepares and prints
 * labels. Initialize reads the command parameters and, when the document carries a SourceMdeBeleg
 * property, loads the linked order or delivery note into AbfBeleg. Prepared handles each article
 * position with a positive quantity: it reads the label configurations, collects charge,
 * serial-number or plain quantity items, optionally reserves a GTIN, and hands everything to an
 * EtikettenDruckManager whose print jobs are then filled with document details. Executing writes
 * the reserved GTINs and runs the manager's prepared work, and Printing prints; both need the
 * manager that Prepared creates.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using belnetor.Mde;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Etikettierung.BusinessLogic;
using belnetor.Sage100.Wawi.Etikettierung.Data;
using belnetor.Sage100.Wawi.Etikettierung.Entities;

using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Shared.Data;
using belnetor.Shared;
using belnetor.Shared.FromSage;

namespace belnetor.Sage100.Wawi.Etikettierung.Mde.Builders
{
    public class MdeBuildDummy : belnetor.Sage100.Wawi.Mde.Builders.MdeBuildDummy
    {
        #region Constants

        /// <summary>
        /// Stores a generated GTIN in EANNummer for one article variant; SaveGtin fills
        /// Artikelnummer and AuspraegungID from the split keys of _gtinToCreate.
        /// </summary>
        const string _sqlGtinStatement = @"update ELBELORArtikelVarianten set EANNummer = @GTIN where Mandant = @Mandant and Artikelnummer = @Artikelnummer and AuspraegungID = @AuspraegungID";

        /// <summary>
        /// Property id whose value is used as the second recipient for the label manager when the
        /// prepared document has no Empfaenger.
        /// </summary>
        const int _propertyMdeEtikettEmpfaengerKonto = 250200303;
        /// <summary>
        /// Property id consulted only when the EtikettReadConfig parameter is 0; a stored value of
        /// 2 then selects the short config read.
        /// </summary>
        const int _propertyMdeEtikettKonfigSyncPrio = 250200304;
        /// <summary>
        /// Error number of the OfficeLineException raised when a position's label configuration
        /// cannot be determined.
        /// </summary>
        const int _errorMissingEtikettConfig = 25020;
        
        #endregion
        #region Fields
        /// <summary>
        /// From the CreateEanIfNotExists parameter; while false, CreateGtin reserves nothing and
        /// SaveGtin has nothing to write.
        /// </summary>
        private bool _createEanIfNotExists = false;
        /// <summary>
        /// Group type for the printer lookup; 0 makes GetEtikettenPrinter return null, so the
        /// configured printers stay unchanged.
        /// </summary>
        private int _gruppenTypPrinter = 0; 
        /// <summary>
        /// Print range passed both to the config lookup and to the label count calculation;
        /// Initialize replaces NotSet with Both.
        /// </summary>
        private EtikettModes _etikettDruckbereich;
        /// <summary>
        /// 0 defers to the mandant property _propertyMdeEtikettKonfigSyncPrio; any other value
        /// decides directly, where 2 means short read.
        /// </summary>
        private short _etikettConfigStamm = 0;

        /// <summary>
        /// Created in Prepared; Executing and Printing use that same instance.
        /// </summary>
        EtikettenDruckManager _etikettenDruckManager;
        /// <summary>
        /// EtikettMenge uses the captured quantity as label count; other modes go through
        /// GetEtikettenAnzahl, with VerpackungsEinheit passing true as its last argument.
        /// </summary>
        MdeCreateEtikettMode _createEtikettMode;

        /// <summary>
        /// Maps "Artikelnummer:AuspraegungID" to a GTIN reserved during Prepared; the key keeps a
        /// variant from being reserved twice, and nothing reaches the database before Executing.
        /// </summary>
        private Dictionary<string, string> _gtinToCreate = new Dictionary<string, string>();

        /// <summary>
        /// Abfertigungsbeleg, falls der abzufertigende Beleg ein Lieferschien (EK) / Auftrag (VK) ist.
        /// </summary>
        private Beleg AbfBeleg;
        #endregion
        #region Overrides

        public override void Initialize(Mandant man, short belegjahr, MdeBeleg mdeBeleg, ApplicationStateInfo errors, bool autoVerarbeiten)
        {
            base.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten);

            // Every option below comes from the MdeBelegart command string and is converted with
            // ConversionHelper.
            _createEanIfNotExists = ConversionHelper.ToBoolean(Expression.GetParameter(MdeBelegart.Command,"CreateEanIfNotExists"));
            _gruppenTypPrinter = ConversionHelper.ToInt32(Expression.GetParameter(MdeBelegart.Command, "GruppenTyp"));
            _etikettDruckbereich = (EtikettModes)ConversionHelper.ToInt16(Expression.GetParameter(MdeBelegart.Command, "EtikettDruckbereich"));
            if (_etikettDruckbereich == EtikettModes.NotSet)
                _etikettDruckbereich = EtikettModes.Both;
            _etikettConfigStamm = ConversionHelper.ToInt16(Expression.GetParameter(MdeBelegart.Command, "EtikettReadConfig")); 
            _createEtikettMode = (MdeCreateEtikettMode)ConversionHelper.ToInt16(Expression.GetParameter(MdeBelegart.Command, "CreateEtikettMode"));

            // Runs after the parameters are set; AbfBeleg stays null when no source link is found.
            InitData();
        }

        protected override void Prepared()
        {
            base.Prepared();

            _etikettenDruckManager = new EtikettenDruckManager(Mandant, VorbereiteterBeleg.MdeErfasser, false);
            _etikettenDruckManager.Initialize(true);

            // Example: EtikettReadConfig 0 and property value 2 gives true; EtikettReadConfig 1
            // gives false whatever the property holds.
            bool shortReadConfig = _etikettConfigStamm == 0 ? ConversionHelper.ToInt16(Mandant.PropertyManager.GetValue(_propertyMdeEtikettKonfigSyncPrio)) == 2 : _etikettConfigStamm == 2;

            // Resolved once for the whole document; null or blank keeps each config's own printer.
            string printer = GetEtikettenPrinter();
            // Only the second recipient argument of the manager's Prepare gets this fallback; the
            // config lookup and the first argument still use VorbereiteterBeleg.Empfaenger.
            string empfaenger = VorbereiteterBeleg.Empfaenger;
            if (string.IsNullOrEmpty(empfaenger))
                empfaenger = ConversionHelper.ToString(Mandant.PropertyManager.GetValue(_propertyMdeEtikettEmpfaengerKonto));

            // Positions with zero or negative quantity and non-article positions are skipped; each
            // remaining position collects into its own ChargeSerienNrItemCollection.
            foreach (MdeBelegPosition vorbereiteteBelegPosition in VorbereiteterBeleg.PositionenFlattern().Where(p => p.PosType == MdePositionsType.Artikelposition && p.Menge > 0))
            {
                ChargeSerienNrItemCollection chargeSerienNrItems = new ChargeSerienNrItemCollection();

                // Configurations are looked up per article variant and recipient for the
                // DeckelEtikett label type.
                var configItems = EtikettConfigData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, VorbereiteterBeleg.MdeErfasser, _etikettDruckbereich, EtikettTypen.DeckelEtikett, shortReadConfig, vorbereiteteBelegPosition.Artikelnummer, vorbereiteteBelegPosition.AuspraegungID, VorbereiteterBeleg.Empfaenger).ToList();
                if (configItems == null)
                    throw new OfficeLineException(_errorMissingEtikettConfig, $"Druck-Konfiguration für Benutzer {VorbereiteterBeleg.MdeErfasser} (Artikel {vorbereiteteBelegPosition.Artikelnummer}:{vorbereiteteBelegPosition.AuspraegungID}) kann nicht ermittelt werden.");

                // Every reference is passed to all three preparers for every config; each one
                // exits early outside its case, so charged references go to PrepareChargen, serial
                // ones to PrepareSeriennummern and references with neither to Prepare.
                foreach (var configItem in configItems)
                {
                    foreach (MdeBelegPositionReferenz reference in vorbereiteteBelegPosition.Referenzen)
                    {
                        PrepareChargen(reference, chargeSerienNrItems, configItem);
                        PrepareSeriennummern(reference, chargeSerienNrItems, configItem);
                        Prepare(reference, chargeSerienNrItems, configItem);
                    }
                }

                // The printer override is applied after the items are built and before they are
                // handed to the manager.
                if (!string.IsNullOrWhiteSpace(printer))
                    configItems.ForEach(p => p.Printer = printer);

                CreateGtin(vorbereiteteBelegPosition);

                _etikettenDruckManager.Prepare(chargeSerienNrItems, VorbereiteterBeleg.Empfaenger, empfaenger, 0, String.Empty, String.Empty, configItems);
                
                // Runs after the manager's Prepare so that DruckEtiketten already holds this
                // position's jobs; it touches every entry in DruckEtiketten.
                AddDetailsToDruckJob();
                AddUserFieldsToDruckJob(vorbereiteteBelegPosition);
            }
        }

        protected override void Executing()
        {
            base.Executing();

            // SaveGtin rethrows any failure, in which case ExecutePrepare is not reached.
            SaveGtin();
            _etikettenDruckManager.ExecutePrepare();
        }

        protected override void Printing()
        {
            base.Printing();

            // Same short-read rule as in Prepared.
            bool shortReadConfig = _etikettConfigStamm == 0 ? ConversionHelper.ToInt16(Mandant.PropertyManager.GetValue(_propertyMdeEtikettKonfigSyncPrio)) == 2 : _etikettConfigStamm == 2;
            _etikettenDruckManager.Print(0,0, shortReadConfig);
        }

        #endregion
        #region Private Methoden

        private void InitData()
        {
            // The property name is matched case-insensitively; without it no source document is
            // linked.
            if (!VorbereiteterBeleg.Eigenschaften.Any(p => p.Eigenschaft.ToLower() == "SourceMdeBeleg".ToLower())) return;

            // The value is expected to hold MachineID, SessionID and MdeBelID parameters in this
            // order, separated by ';'.
            var defMdeBel = VorbereiteterBeleg.Eigenschaften.Find(p => p.Eigenschaft.ToLower() == "SourceMdeBeleg".ToLower()).Wert.Split(new char[] { ';' });

            var machine = ConversionHelper.ToString(StringExpression.GetParameter(defMdeBel[0], "MachineID", ""));
            var session = ConversionHelper.ToInt32(StringExpression.GetParameter(defMdeBel[1], "SessionID", "0"));
            // A failed parse leaves mdbId at 0, which the next check treats as no link.
            long.TryParse(ConversionHelper.ToString(StringExpression.GetParameter(defMdeBel[2], "MdeBelID", "")), out long mdbId);

            if (mdbId <= 0) return;

            string sql = "select distinct MdeBelID, BelIdELBELOR, BelegnummerELBELOR, ReferenzBelId, Referenznummer, Referenztyp from abaMdeBelege with (readuncommitted) " +
                "where Mandant = @Mandant and MdeBelID = @mdeBelId and MachineID = @machineId and SessionId = @sessionId";

            var mdbZielBelegKey = Mandant.MainDevice.QueryFirstOrDefault<MdeZielBelegKey>(sql, new { Mandant = Mandant.Id, MdeBelId = mdbId, MachineId = machine, SessionId = session });
            // Loading is attempted only for a found row with a positive BelIdELBELOR whose
            // Referenztyp contains VK or EK.
            if (mdbZielBelegKey != null && mdbZielBelegKey.BelIdELBELOR > 0 && (mdbZielBelegKey.Referenztyp.Contains("VK") || mdbZielBelegKey.Referenztyp.Contains("EK")))
            {
                // Only a Referenztyp equal to "vk" in any case yields Auftrag; every other value,
                // such as "EK", yields Lieferschein.
                AbfBeleg = new Beleg(Mandant, mdbZielBelegKey.Referenztyp.ToLower() == "vk" ? Erfassungsart.Auftrag : Erfassungsart.Lieferschein);
                if (AbfBeleg.Load(mdbZielBelegKey.BelIdELBELOR))
                    return;
                // AbfBeleg stays assigned when Load fails; AddDetailsToDruckJob uses it only while
                // its Handle is positive.
                if (AbfBeleg.Errors.Any())
                    TraceLog.LogError(AbfBeleg.Errors.GetDescriptionSummary());
            }
        }

        private void AddDetailsToDruckJob()
        {
            // A non-zero FaBelID becomes the BelID of every job; a loaded AbfBeleg then replaces
            // it, so FaBelID 17 with Handle 42 ends as BelID 42.
            if (VorbereiteterBeleg.FaBelID.GetValueOrDefault() != 0)
                _etikettenDruckManager.DruckEtiketten.ForEach(p => p.DruckEtikettDetails.BelID = Renlarex.Core.Tools.ConversionHelper.ToInt32(VorbereiteterBeleg.FaBelID));

            if (AbfBeleg != null && AbfBeleg.Handle > 0)
            {
                foreach (var itemMain in _etikettenDruckManager.DruckEtiketten)
                {
                    var item = itemMain.DruckEtikettDetails;
                    item.BelID = AbfBeleg.Handle;
                    item.Belegart = AbfBeleg.Belegart?.Bezeichnung;
                    item.Periode = AbfBeleg.Periode;
                    item.Belegdatum = AbfBeleg.Belegdatum;
                    item.Belegjahr = AbfBeleg.Belegjahr;
                    item.Belegnummer = AbfBeleg.Belegnummer;
                    item.BelegnummerFormatiert = AbfBeleg.BelegnummerFormatiert;
                    // Orders take the sales address number, delivery notes the purchase one.
                    item.A0Adresse = ((AbfBeleg.Erfassungsart == Erfassungsart.Auftrag) ? AbfBeleg.VKA0AdressNummer : AbfBeleg.EKA0AdressNummer);
                    item.A0Empfaenger = AbfBeleg.A0Konto;
                    item.A0Matchcode = AbfBeleg.A0Matchcode;
                    item.A1Adresse = AbfBeleg.A1AdressNummer;
                    item.Referenznummer = AbfBeleg.Referenznummer;
                    item.Referenzzeichen = AbfBeleg.Referenzzeichen;
                    item.Lieferschein = AbfBeleg.EKLieferschein;
                    // Links the first AbfBeleg position with the same article and variant; stays
                    // null when none matches.
                    item.BelPosID = AbfBeleg.Positionen.FirstOrDefault(p => p.Artikelnummer == itemMain.Artikelnummer && p.AuspraegungsHandle == itemMain.AuspraegungId)?.Handle;
                }
            }
        }

        private void AddUserFieldsToDruckJob(MdeBelegPosition mdeBelegPosition)
        {
            foreach (DruckArtikelItem druckEtikett in _etikettenDruckManager.DruckEtiketten)
            {
                // Applied for each job in the manager, once with the job's own fields and once
                // with those of its details.
                mdeBelegPosition.UserDefinedFields.Overwrite(druckEtikett.UserDefinedFields, false);
                mdeBelegPosition.UserDefinedFields.Overwrite(druckEtikett.DruckEtikettDetails.UserDefinedFields, false);
            }
        }

        private void Prepare(MdeBelegPositionReferenz posRef, ChargeSerienNrItemCollection chargeSerienNrItems, EtikettConfig configItem)
        {
            // A reference with quantity only gets a single NotSet item under an empty
            // charge/serial key.
            if (posRef.Chargen.Count > 0 || posRef.Serien.Count > 0) return; //Wenn der Eintrag Chargen oder Seriennummern adressiert wird er nicht auf Anzahl
            ChargeSerienNrItem chargeSerienNrItem = GetChargenSeriennummerItem(posRef, chargeSerienNrItems, ChargeSerienNrModes.NotSet, (posRef.Menge ?? 0), configId: configItem.Id);
            chargeSerienNrItem.Menge = _createEtikettMode == MdeCreateEtikettMode.EtikettMenge ? (posRef.Menge ?? 0) : EtikettConfigData.GetEtikettenAnzahl(configItem, _etikettDruckbereich, (posRef.Menge ?? 0), _createEtikettMode == MdeCreateEtikettMode.VerpackungsEinheit);
            // The count is rounded up, so a computed 2.5 labels becomes Anzahl 3; a missing
            // quantity counts as 0.
            configItem.Anzahl = ConversionHelper.ToInt32(Math.Ceiling(chargeSerienNrItem.Menge));
        }
        private void PrepareChargen(MdeBelegPositionReferenz posRef, ChargeSerienNrItemCollection chargeSerienNrItems, EtikettConfig configItem)
        {
            // One item per charge, keyed by the charge value, so repeated charges share one item.
            if (posRef.Chargen.Count == 0) return; //Wenn es keine Chargen gibt, aussteigen
            foreach (var chargenBestandItem in posRef.Chargen)
            {
                ChargeSerienNrItem chargeSerienNrItem = GetChargenSeriennummerItem(posRef, chargeSerienNrItems, ChargeSerienNrModes.Charge, (chargenBestandItem.Menge.Value), chargenBestandItem.Charge, configItem.Id);
                // Menge is reassigned even when the item already existed; the last charge
                // processed also sets configItem.Anzahl.
                chargeSerienNrItem.Menge = _createEtikettMode == MdeCreateEtikettMode.EtikettMenge ? (chargenBestandItem.Menge ?? 0) : EtikettConfigData.GetEtikettenAnzahl(configItem, _etikettDruckbereich, (chargenBestandItem.Menge ?? 0), _createEtikettMode == MdeCreateEtikettMode.VerpackungsEinheit);
                configItem.Anzahl = ConversionHelper.ToInt32(Math.Ceiling(chargeSerienNrItem.Menge));
            }
        }

        private void PrepareSeriennummern(MdeBelegPositionReferenz posRef, ChargeSerienNrItemCollection chargeSerienNrItems, EtikettConfig configItem)
        {
            // Each serial number gets its own item created with quantity 1.
            if (posRef.Serien.Count == 0) return; //Wenn es keine Seriennummern gibt, aussteigen
            foreach (var seriennummerItem in posRef.Serien)
            {
                ChargeSerienNrItem chargeSerienNrItem = GetChargenSeriennummerItem(posRef, chargeSerienNrItems, ChargeSerienNrModes.Seriennummer, 1, seriennummerItem.Seriennummer, configItem.Id);
                // Outside EtikettMenge the count is computed for a single unit, matching one
                // serial number.
                chargeSerienNrItem.Menge = _createEtikettMode == MdeCreateEtikettMode.EtikettMenge ? (posRef.Menge ?? 0) : EtikettConfigData.GetEtikettenAnzahl(configItem, _etikettDruckbereich, 1, _createEtikettMode == MdeCreateEtikettMode.VerpackungsEinheit);
                configItem.Anzahl = ConversionHelper.ToInt32(Math.Ceiling(chargeSerienNrItem.Menge));
            }
        }

        /// <summary>
        /// A GTIN is reserved only when the option is on, the variant has none yet and no
        /// reservation exists for its key.
        /// </summary>
        private void CreateGtin(MdeBelegPosition mdePos)
        {
            if (!_createEanIfNotExists) return;
            var key = $"{mdePos.Artikelnummer}:{mdePos.AuspraegungID}";
            if (_gtinToCreate.ContainsKey(key)) return;
            if (!string.IsNullOrWhiteSpace(mdePos.ArtikelVariantenItem.EANNummer)) return;

            // A blank result reserves nothing, and the position keeps its empty EAN.
            var gtin = EANFunctions.GetNextFreeEAN(Mandant);
            if (!string.IsNullOrWhiteSpace(gtin))
                _gtinToCreate.Add(key, gtin);
        }

        private void SaveGtin()
        {
            try
            {
                foreach (var key in _gtinToCreate.Keys)
                {
                    // Splits the key back into its two parts, e.g. "4711:3" into "4711" and "3".
                    var artTeile = key.Split(new char[] { ':' }, StringSplitOptions.RemoveEmptyEntries);
                    Mandant.MainDevice.Execute(_sqlGtinStatement, new { Mandant = Mandant.Id, Artikelnummer = artTeile[0], AuspraegungID = artTeile[1], GTIN = _gtinToCreate[key] });
                }
            }
            catch (Exception ex)
            {
                // Logged here and then rethrown, so the caller still sees the failure.
                TraceLog.LogException(ex);
                throw;
            }
        }
        private ChargeSerienNrItem GetChargenSeriennummerItem(MdeBelegPositionReferenz posRef, ChargeSerienNrItemCollection chargeSerienNrItems, ChargeSerienNrModes chargeSerienNrMode, decimal menge, string chargeSerienNr = "", int configId = 0)
        {
            // Example key for article 4711, variant 3, no charge, mode NotSet and config 5:
            // "4711::3::::NotSet::5"; a match returns the existing item and the menge argument is
            // not applied.
            var key = $"{posRef.Parent.Artikelnummer}::{posRef.Parent.AuspraegungID}::{chargeSerienNr}::{chargeSerienNrMode}::{configId}";
            if (chargeSerienNrItems.Contains(key))
                return chargeSerienNrItems[key];

            // The expiry date is queried only for charges; every other mode, and a null query
            // result, ends as DateTime.MinValue.
            DateTime? verfallsdatum = (chargeSerienNrMode == ChargeSerienNrModes.Charge ? ChargeData.GetVerfallsdatum(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, posRef.Parent.Artikelnummer, posRef.Parent.AuspraegungID, chargeSerienNr) : new DateTime?(DateTime.MinValue));

            ChargeSerienNrItem chargeSerienNrItem = new ChargeSerienNrItem()
            {
                Artikelnummer = posRef.Parent.Artikelnummer,
                AuspraegungId = posRef.Parent.AuspraegungID,
                ChargeSerienNrModus = chargeSerienNrMode,
                ChargeSerienNr = chargeSerienNr,
                Chargenpflicht = posRef.Parent.Chargenpflicht ?? 0,
                Nachweispflicht = posRef.Parent.Nachweispflicht ?? 0,
                Dezimalstellenbasis = posRef.Parent.ArtikelItem.DezimalstellenBasis ?? 0,
                Menge = menge,
                Verfallsdatum = verfallsdatum ?? DateTime.MinValue,
                ConfigId = configId
            };

            chargeSerienNrItems.Add(chargeSerienNrItem);

            return chargeSerienNrItem;
        }

        private string GetEtikettenPrinter()
        {
            if (_gruppenTypPrinter == 0) return null;
            // Both the group type and a USER_EtikettDrucker field with a value are needed before
            // the database is asked.
            if (!VorbereiteterBeleg.UserDefinedFields.Contains("USER_EtikettDrucker")) return null;

            var usrFEtitDrucker = VorbereiteterBeleg.UserDefinedFields.FirstOrDefault(p => p.Field.ToLower().Contains("USER_EtikettDrucker".ToLower()));
            if (usrFEtitDrucker == null) return null;

            string gruppe = ConversionHelper.ToString(usrFEtitDrucker.Value);
            if (string.IsNullOrWhiteSpace(gruppe)) return null;

            var sql = "select top 1 Bezeichnung from ELBELORGruppen with (readuncommitted) where Mandant = @Mandant and Gruppe = @Gruppe and Typ = @Typ";
            // The first Bezeichnung of the ELBELORGruppen row matching mandant, group and type
            // becomes the printer; no row gives null.
            return Mandant.MainDevice.QueryFirstOrDefault<string>(sql, new { Mandant = Mandant.Id, Gruppe = gruppe, Typ = _gruppenTypPrinter });
        }

        #endregion
    }
}
