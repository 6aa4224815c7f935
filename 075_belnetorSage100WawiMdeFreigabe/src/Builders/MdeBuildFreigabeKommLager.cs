/*
 * Runs and maintains picking-store refills for one Mandant. A release takes a stored settings
 * record, may first delete earlier target documents, copies the settings onto an
 * MdeKommLagerFuellen run, then calls Validate, Prepare and Execute in that order and stops at the
 * first stage that reports errors. The array overload loads several settings records and gathers
 * the errors of every run. The position methods add, change or delete prepared positions and catch
 * their exceptions into Errors. All database work uses the Mandant's main device connection and
 * transaction.
 */
using belnetor.Mde;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Mde.Freigabe.Helpers;
using belnetor.Shared;
using belnetor.Shared.Data;
using Renlarex.Core.Tools;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Basic;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Collections.Generic;
using System.Linq;
using DbAccess = Renlarex.OfficeLine.Data;
using LagerHelper = belnetor.OfficeLine.Wawi.MDE.LagerHelper;

namespace belnetor.Sage100.Wawi.Mde.Freigabe.Builders
{
    /// <summary>
    /// Keeps no data between calls apart from Errors, ConnID and the two flags that are handed to
    /// each run.
    /// </summary>
    public class MdeBuildFreigabeKommLager
    {
        public Mandant Mandant
        {
            get;
            private set;
        }

        public int ConnID
        {
            get;
            private set;
        }

        /// <summary>
        /// Copied onto every refill run before Validate; what they switch is decided inside
        /// MdeKommLagerFuellen.
        /// </summary>
        public bool PrepareData { get; set; }
        public bool ExecuteData { get; set; }

        /// <summary>
        /// The single release replaces this and the array overload swaps it for the gathered
        /// result, but the position methods only append, so their errors pile up until the next
        /// release.
        /// </summary>
        public ApplicationStateInfo Errors { get; private set; } = new ApplicationStateInfo();

        public MdeBuildFreigabeKommLager(Mandant man, int connId)
        {
            // A null Mandant is rejected here because every data call goes through
            // Mandant.MainDevice.
            Mandant = man ?? throw new ArgumentNullException("man", "Mandant nicht übergeben.");
            ConnID = connId;
        }

        /// <summary>The builder of the picking-store screen's position edits (077), which name no connection.</summary>
        public MdeBuildFreigabeKommLager(Mandant man) : this(man, 0) { }

        public void BelegFreigabe(MdeKommLagerProperty kommLager) 
        {
            // A fresh state per run keeps messages from earlier calls out, which lets the array
            // overload copy exactly this record's outcome.
            Errors = new ApplicationStateInfo();

            // Deletion comes before validation, so old target documents are gone even when the new
            // run then fails to validate.
            DeleteFreigabe(kommLager);
            // A record without a connection takes the builder's ConnID; this changes the passed
            // record, and with the one-argument constructor both stay 0.
            if (kommLager.ConnId == 0)
                kommLager.ConnId = ConnID;

            var cLager = GetKommLagerFuellen(kommLager);
            cLager.PrepareData = PrepareData;
            cLager.ExecuteData = ExecuteData;

            // Each stage runs only if the one before left no errors; for example, Validate
            // returning false means Prepare and Execute are never called and only the validation
            // errors are copied.
            if (!cLager.Validate())
                cLager.Errors.CopyTo(Errors);
            else
            {
                cLager.Prepare();
                if (cLager.Errors.Any())
                    cLager.Errors.CopyTo(Errors);
                else
                {
                    cLager.Execute();
                    if (cLager.Errors.Any())
                        cLager.Errors.CopyTo(Errors);
                }
            }
        }

        /// <summary>
        /// Each inner call resets Errors, so the outcomes of all records are gathered and Errors
        /// then shows them together plus any exception caught here.
        /// </summary>
        public void BelegFreigabe(int[] kommLagerId)
        {
            var allErrors = new ApplicationStateInfo();
            try
            {
                // The throw fires only on a null result; an empty list runs nothing and leaves
                // Errors empty.
                var kLager = MdeKommLagerPropertyData.Get(this.Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, kommLagerId) ??
                    throw new OfficeLineException("Datensätze für 'Kommissionierlager füllen' nicht gefunden.");

                foreach (var item in kLager)
                {
                    BelegFreigabe(item);
                    // Must follow the run directly, since the next call to the single overload
                    // replaces Errors.
                    Errors.CopyTo(allErrors);
                }
            }
            catch (Exception exc)
            {
                // An exception from loading or from one run ends the loop; outcomes of records
                // already processed stay in the gathered errors.
                allErrors.AppendException(exc);
            }
            Errors = allErrors;
        }

        public void AddNewPreparedPosition(MdeKommLagerShortItem keyItem, int kommLagerId, decimal mengeBasis, string infoText)
        {
            var man = Mandant;
            try
            {
                var items = MdeKommLagerData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), keyItem);
                // At most one prepared position may exist per key; a second add for the same key
                // ends in Errors and nothing is saved.
                if (items.Any())
                    throw new OfficeLineException("Datensatz (Artikel " + keyItem.Artikelnummer + ") für Komm-Lager bereits vorhanden.");

                var kLager = MdeKommLagerPropertyData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), Mandant.Id, new int[] { kommLagerId });
                // Only the first matching settings record supplies the target location and the
                // matchcode for the message.
                if (kLager == null || !kLager.Any())
                    throw new OfficeLineException(string.Format("Einstellungen für Komm.-Lager füllen (ID {0}) nicht gefunden.", kommLagerId));

                // The article supplies the bill-of-material type, the source place and the
                // conversion from base to stock quantity.
                var artikel = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), Mandant.Id, keyItem.Artikelnummer, true);

                // The source place defaults to 0 when the article has none, and MengeLager is
                // derived from mengeBasis by the calculator for stock movements.
                var item = new MdeKommLager()
                {
                    ConnID = keyItem.ConnID,
                    Mandant = keyItem.Mandant,
                    Artikelnummer = keyItem.Artikelnummer,
                    AuspraegungID = keyItem.AuspraegungID,
                    Stuecklistentyp = artikel.Stuecklistentyp,
                    HerkunftslagerplatzID = artikel.PlatzID,
                    HerkunftsLagerkennung = LagerData.LagerplatzToLagerkennung(Mandant, artikel.PlatzID ?? 0),

                    ZiellagerplatzID = kLager.First().LagerplatzIdZiel.GetValueOrDefault(),
                    ZielLagerkennung = kLager.First().LagerkennungZiel,

                    MengeBasis = mengeBasis,
                    MengeLager = new MengenCalculator(artikel).GetMenge(mengeBasis, belnetor.Shared.FromSage.ArtikelMengenart.lagerbewegung, false),

                    Memo = infoText,
                    IstManuell = true,
                    Guid = System.Guid.NewGuid()
                };

                // The target is resolved in order: place ID from the settings, then a handle from
                // the target Lagerkennung, then the first place of the target Standort, else error
                // 25020. A null LagerIdZiel becomes 0 through GetValueOrDefault and so enters this
                // branch.
                if (item.ZiellagerplatzID == null || item.ZiellagerplatzID == 0)
                {
                    if (!string.IsNullOrWhiteSpace(item.ZielLagerkennung))
                        item.ZiellagerplatzID = LagerHelper.GetLagerplatzHandle(Mandant, item.ZielLagerkennung);
                    else if (!string.IsNullOrWhiteSpace(kLager.First().StandortZiel))
                    {
                        item.ZiellagerplatzID = LagerData.GetLagerplaetzeByStandort(Mandant, kLager.First().StandortZiel).FirstOrDefault();
                        item.ZielLagerkennung = LagerData.LagerplatzToLagerkennung(Mandant, (int)item.ZiellagerplatzID);
                    }
                    else
                        throw new OfficeLineException(25020, "Kein Ziellager angegeben in Einstellungen für Komm.-Lager füllen " + kLager.First().Matchcode + ".");

                }
                else
                    item.ZielLagerkennung = LagerData.LagerplatzToLagerkennung(Mandant, (int)item.ZiellagerplatzID);

                MdeKommLagerData.Save(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), item);
            }
            catch (Exception ex)
            {
                // Any failure in the checks or the save ends up in Errors instead of reaching the
                // caller.
                Errors.AppendException(ex);
            }
        }

        public void DeletePreparedPosition(List<string> recordKeys)
        {
            try
            {
                foreach (var recordKey in recordKeys)
                {
                    // One key can match several rows; each one is deleted by its ID. A bad key
                    // stops the loop, and rows of earlier keys are already deleted.
                    var items = MdeKommLagerData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), GetKey(recordKey));
                    foreach (var item in items)
                        MdeKommLagerData.Delete(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), item.ID);
                }
            }
            catch (Exception exc)
            {
                Errors.AppendException(exc);
            }
        }

        /// <summary>
        /// Sets the quantity (base unit, the stock quantity with it) and the memo of the prepared positions of
        /// the key (077's MdeKommLagerChangePos); a failure ends up in Errors.
        /// </summary>
        public void ChangePreparedPosition(string recordKey, decimal mengeBasis, string infoText)
        {
            try
            {
                // The article is reloaded per row so the stock quantity uses that row's own
                // conversion.
                foreach (var item in MdeKommLagerData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), GetKey(recordKey)))
                {
                    var artikel = ArtikelData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, item.Artikelnummer, true);
                    item.MengeBasis = mengeBasis;
                    item.MengeLager = new MengenCalculator(artikel).GetMenge(mengeBasis, belnetor.Shared.FromSage.ArtikelMengenart.lagerbewegung, false);
                    MdeKommLagerData.Save(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), item);
                    // The memo is written in a second call after the save, so if it fails the new
                    // quantities are already stored.
                    UpdateMemo(item, infoText);
                }
            }
            catch (Exception exc)
            {
                Errors.AppendException(exc);
            }
        }

        /// <summary>
        /// Logs and rethrows, so ChangePreparedPosition's catch turns the failure into an Errors
        /// entry.
        /// </summary>
        private void UpdateMemo(MdeKommLager item, string memo)
        {
            try
            {
                item.Memo = memo;
                MdeKommLagerData.UpdateMemo(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), item.ID, memo);
            }
            catch (Exception exc)
            {
                TraceLog.LogException(exc);
                throw;
            }
        }


        #region PrivateMethods

        /// <summary>
        /// Maps the stored settings onto a new refill run; nullable flags default to false or zero.
        /// </summary>
        private belnetor.OfficeLine.Wawi.MDE.MdeKommLagerFuellen GetKommLagerFuellen(MdeKommLagerProperty item)
        {
            var cLager = new belnetor.OfficeLine.Wawi.MDE.MdeKommLagerFuellen();
            // The run gets its own message and error objects; BelegFreigabe reads cLager.Errors
            // after every stage.
            cLager.Initialize(Mandant, item.ConnId, item.Id, new Message(), new ApplicationStateInfo());

            // Every run is set up for exactly one device.
            cLager.AnzahlGeraete = 1;

            // The stored numbers are cast straight to the run's enums, so their values must match
            // those enum members.
            cLager.ModeMengenBerechnung = (belnetor.OfficeLine.Wawi.MDE.MdeKommLagerFuellen.MdeKommLagerCalcMode)item.MengeberechnungModus;
            cLager.AuffuellenAufLagerbestandsgrenzeMaximum = item.AuffuellenAufLagerbestandsgrenze.GetValueOrDefault();

            cLager.ChargenMode = (belnetor.OfficeLine.Wawi.MDE.MdeKommLagerFuellen.MdeKommissionierlagerChargenMode)item.ChargenMhdModus.GetValueOrDefault();

            cLager.FreigabeStatusZulaessigModusZiellager = (int)item.FreigabeStatusZulaessigModusZiellager.GetValueOrDefault();

            cLager.KomSollbelege = item.MitKomSollbelege.GetValueOrDefault();
            cLager.VerkaufSollbelege = item.MitVerkaufSollbelege.GetValueOrDefault();
            cLager.PpsSollbelege = item.MitPpsSollbelege.GetValueOrDefault();

            cLager.LagerbestandQuellagerPruefen = item.LagerbestandQuellagerPruefen.GetValueOrDefault();
            cLager.Lagerbewegungsart = ConversionHelper.ToString(item.Lagerbewegungsart);
            cLager.MdeBelegart = ConversionHelper.ToString(item.MdeBelegkennzeichen);
            cLager.MdeQuellbelegarten = ConversionHelper.ToString(item.MdeQuellbelegarten);

            cLager.MdeQuellbelegeFilternZiellager = item.MdeQuellbelegeFilternZiellager.GetValueOrDefault();
            cLager.MdeQuellbelegartenLieferterminZeitraumTage = item.MdeQuellbelegartenLieferterminZeitraumTage.GetValueOrDefault();

            cLager.SollbelegeLoeschen = item.SollbelegeLoeschen.GetValueOrDefault();
            cLager.StuecklistenAufloesen = item.StuecklistenAufloesen.GetValueOrDefault();

            cLager.LagerplatzzuordnungArt = (belnetor.OfficeLine.Wawi.MDE.MdeKommLagerFuellen.MdeKommLagerplatzZuordnungsart)item.LagerplatzZuordnungZiellager;
            // The target location fields are set only for this assignment kind, and the place ID
            // is forced to 0 so the location fields decide the target.
            if (item.LagerplatzZuordnungZiellager == (int)belnetor.OfficeLine.Wawi.MDE.MdeKommLagerFuellen.MdeKommLagerplatzZuordnungsart.ZiellagerEinstellungenVerwenden)
            {
                cLager.ZielStandort = ConversionHelper.ToString(item.StandortZiel);
                cLager.ZielKommissionierzone = ConversionHelper.ToString(item.KommissionierzoneZiel);
                cLager.Ziellager = ConversionHelper.ToString(item.LagerkennungZiel);
                cLager.ZielLagerplatzId = 0;
            }
            cLager.ArtikelMitPickplatz = false;
            // True in the settings sums positions per place in the target document; false or null
            // adds separate positions.
            cLager.MdeSollbelegLagerposMode = item.LagerplaetzeInZielbelegZusammenfassen.GetValueOrDefault() ?
                belnetor.OfficeLine.Wawi.MDE.MdeKommLagerFuellen.MdeKommLagerSollbelegLagerposMode.SummarizePositions : belnetor.OfficeLine.Wawi.MDE.MdeKommLagerFuellen.MdeKommLagerSollbelegLagerposMode.AddPositions;
            return cLager;
        }

        private void DeleteFreigabe(MdeKommLagerProperty kommLager)
        {
            // Only active when the settings ask for target documents to be deleted.
            if (kommLager.SollbelegeLoeschen.GetValueOrDefault())
            {
                var existingBelegList = FreigabeHelperKommLager.GetFreigabeBelege(Mandant, kommLager, false);

                // Deletes documents tagged with this settings ID or with no KommLagerId property
                // at all; with Id 5, a document tagged "5" or untagged goes, one tagged "7" stays.
                existingBelegList.Where(b => b.Eigenschaften.Any(e => e.Eigenschaft == "KommLagerId" && e.Wert == kommLager.Id.ToString()) ||
                !(b.Eigenschaften.Any(e => e.Eigenschaft == "KommLagerId")))
                    .ForEach(b => MdeBelegeData.Delete(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, b.SessionID, b.MachineID, b.MdeBelID, (TableMode)(-1)));
            }
        }
        /// <summary>
        /// Reads a colon-separated key whose first seven fields are Mandant, ConnID, article,
        /// variant ID, bill-of-material type, source and target Lagerkennung; "1:0:A100:0:0:L1:L2"
        /// fills all seven, fewer fields throw error 25020, extra fields are ignored.
        /// </summary>
        private MdeKommLagerShortItem GetKey(string recordKey)
        {
            var keyItems = recordKey.Split(':');
            if (keyItems.Length < 7)
                throw new OfficeLineException(25020, "Zu wenige Parameter im Schlüssel " + recordKey + " übergeben");
            return new MdeKommLagerShortItem()
            {
                Mandant = ConversionHelper.ToInt16(keyItems[0]),
                ConnID = ConversionHelper.ToInt32(keyItems[1]),
                Artikelnummer = ConversionHelper.ToString(keyItems[2]),
                AuspraegungID = ConversionHelper.ToInt32(keyItems[3]),
                Stuecklistentyp = ConversionHelper.ToInt16(keyItems[4]),
                HerkunftsLagerkennung = ConversionHelper.ToString(keyItems[5]),
                ZielLagerkennung = ConversionHelper.ToString(keyItems[6])
            };
        }
        #endregion
    }
}
