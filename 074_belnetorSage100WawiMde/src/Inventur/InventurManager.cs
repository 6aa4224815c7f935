/*
 * Keeps MDE inventory data in step with a count list (Zaehlliste). It loads or creates the
 * InventurBelegItem, writes the MDE method and NVE settings into the item's user fields, and fills
 * or clears one MDE inventory row per storage place. All methods share the Mandant, InventurItem
 * and TableMode, and most of them return early when the count list id is zero or negative.
 * RefreshDataAfterHistorieInsert is meant to run once the history rows exist, because it copies
 * fields into those rows.
 */
using System.Collections.Generic;
using System.Linq;
using belnetor.Mde;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Lager.Inventur;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Mde.Inventur
{
    /// <summary>
    /// Manager für die Zaehllisten
    /// </summary>
    public class InventurManager
    {
        /// <summary>
        /// Initialisiert den Inventurmanager.
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="zaehllisteId"></param>
        /// <param name="tableMode"></param>
        public InventurManager(Mandant mandant, int zaehllisteId, InventurTableMode tableMode)
            : this(mandant, tableMode)
        {
            // Loads the stored count list for the given table. When none exists, a new item
            // carrying only Mandant and ZaehllisteID is used, so InventurItem is never null after
            // this constructor.
            this.InventurItem = InventurBelegData.Get(this.Mandant, zaehllisteId, tableMode, false);

            //wenn neue Inventur, dann InventurBlegItem erzeugen
            if (this.InventurItem == null)
                this.InventurItem = new InventurBelegItem { Mandant = mandant.Id, ZaehllisteID = zaehllisteId };
        }

        /// <summary>
        /// Initialisiert den Inventurmanager.
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="inventurItem"></param>
        /// <param name="tableMode"></param>
        public InventurManager(Mandant mandant, InventurBelegItem inventurItem, InventurTableMode tableMode) : this(mandant, tableMode)
        {
            this.InventurItem = inventurItem;
        }
        
        /// <summary>
        /// Konstruktor
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="tableMode"></param>
        public InventurManager(Mandant mandant, InventurTableMode tableMode)
        {
            this.Mandant = mandant;
            this.TableMode = tableMode;
        }

        /// <summary>
        /// Der zugehörige Mandant
        /// </summary>
        public Mandant Mandant { get; }

        /// <summary>
        /// Der Inventur Eintrag
        /// </summary>
        public InventurBelegItem InventurItem { get; private set; }

        /// <summary>
        /// Liefert die Quelltabelle
        /// </summary>
        public InventurTableMode TableMode { get; private set; }

        /// <summary>
        /// prüft, ob alle Belege der übernommenen Inventur verarbeitet sind
        /// </summary>
        /// <returns></returns>
        public bool ValidateInventurUebernahme()
        {
            // Fetches MDE document headers restricted by the SQL condition on the inventory flag
            // of their document type.
            var mdeBelege = MdeBelegeData.GetMdeBelegeKoepfeByReferenz(this.Mandant.MainDevice.RealConnection(), this.Mandant.MainDevice.RealTransaction(), this.Mandant.Id, null, null, 0, 0, "abaMdeBelegarten.IstInventur = -1");
            // Returns true when no unprocessed document targets this count list, and also when the
            // list is empty. The match compares Empfaenger with the id as text, so ZaehllisteID 42
            // matches only "42".
            return !mdeBelege.Any(b => !b.IstVerarbeitet && b.Empfaenger == this.InventurItem.ZaehllisteID.ToString());
        }

        /// <summary>
        /// aktuelle Belege löschen, welche nicht mehr im Lager vorhanden sind
        /// </summary>
        public void ExecuteInventurUebernahmeBefore()
        {
            try
            {
                MdeInventurData.DeleteNotExistingInventur(this.Mandant.MainDevice.RealConnection(), this.Mandant.MainDevice.RealTransaction(), this.Mandant.Id);
            }
            catch (System.Exception e)
            {
                // The exception is logged and then rethrown unchanged, so the caller still sees
                // the failure.
                TraceLog.LogException(e);
                throw;
            }
        }

        /// <summary>
        /// Schreibt MDE Properties in den Inventurbeleg
        /// </summary>
        public void SetInventurMdeProperties(InventurEroeffnungConfig inventurEroeffnungConfig)
        {
            // Count lists without a positive id are skipped entirely, including the save.
            if (this.InventurItem.ZaehllisteID <= 0)
                return;

            // The method enum is stored as its short value. ResetInventurPermanent and
            // RefreshDataAfterHistorieInsert read it back from this field.
            this.InventurItem.UserDefinedFields["USER_MDEInventurmethode"].Value = (short)inventurEroeffnungConfig.MdeInventurmethode;
            // The field holds the inverse of the NVE setting: true is stored as false, false is
            // stored as true, and null stays null.
            this.InventurItem.UserDefinedFields["USER_OhneNVEBehandlung"].Value =
                 inventurEroeffnungConfig.MdeInventurBehandlungNVE == null ? null : (bool?)!inventurEroeffnungConfig.MdeInventurBehandlungNVE;

            InventurBelegData.Save(this.Mandant, this.InventurItem, this.TableMode, false);

            // The stock refresh runs only for the live table. In Historie mode only the fields are
            // saved.
            if (TableMode == InventurTableMode.Standard)
                RefreshInventurLagerDataByInventurTyp(inventurEroeffnungConfig.MdeInventurmethode);
        }

        /// <summary>
        /// Aktualisiert den Inventurstand der Zählliste nach Inventurtyp
        /// </summary>
        /// <param name="inventurmethode"></param>
        private void RefreshInventurLagerDataByInventurTyp(MdeInventurTyp? inventurmethode)
        {
            if (this.TableMode != InventurTableMode.Standard)
                return;

            // Only InventurRestbestandZumStichtag and PermanenteInventur trigger an update.
            // AktuelleInventur, UebernommeneAlt, null and any other value leave the stock data as
            // it is.
            switch (inventurmethode)
            {
                case MdeInventurTyp.AktuelleInventur:
                    break;
                case MdeInventurTyp.UebernommeneAlt:
                    break;
                case MdeInventurTyp.InventurRestbestandZumStichtag:
                    // Rundungsfehler durch MDE beseitigen
                    InventurBelegData.UpdateInventurModeStichtagRest(this.Mandant, this.InventurItem.ZaehllisteID,DateFunctions.ManJahr);
                    break;
                case MdeInventurTyp.PermanenteInventur:
                    InventurBelegData.UpdateInventurModePermanent(this.Mandant, this.InventurItem.ZaehllisteID);
                    break;
            }
        }

        /// <summary>
        /// fügt MDE Inventur Datensätze hinzu, falls Ausführung auf LIVE Inventurtabelle
        /// </summary>
        public void AddMdeInventurData(InventurEroeffnungConfig inventurEroeffnungConfig)
        {
            // Existing rows are cleared first, so calling this again replaces the rows instead of
            // adding duplicates.
            DeleteMdeInventurData();

            // The guard checks the config's ZaehllisteId, while the rows themselves take
            // ZaehllisteID, Zaehlliste and Jahr from InventurItem.
            if (inventurEroeffnungConfig.ZaehllisteId <= 0)
                return;

            // One MDE inventory row is saved for each storage place in the configured Lager and
            // Lagerplatz ranges. An empty range saves nothing.
            List<int> lagerplaetze = LagerData.GetLagerplaetze(this.Mandant, inventurEroeffnungConfig.LagerVon, inventurEroeffnungConfig.LagerBis, inventurEroeffnungConfig.LagerplatzVon, inventurEroeffnungConfig.LagerplatzBis);
            List<string> standorte = new List<string>();

            foreach (var lagerplatz in lagerplaetze)
            {
                MdeInventurData.Save(this.Mandant.MainDevice.RealConnection(), this.Mandant.MainDevice.RealTransaction(), this.GetNewMdeInventurItem(this.InventurItem, lagerplatz));

                string standort = LagerData.GetStandort(this.Mandant, lagerplatz);
                if (!string.IsNullOrWhiteSpace(standort) && !standorte.Contains(standort))
                    standorte.Add(standort);
            }

            // USER_Standort is set only when all places belong to exactly one non-blank location.
            // Places in A and A give A, while places in A and B, or places with no location at
            // all, leave the field unchanged.
            if (standorte.Count == 0 || standorte.Count > 1) return;

            this.InventurItem.UserDefinedFields["USER_Standort"].Value = standorte.FirstOrDefault();
            InventurBelegData.Save(this.Mandant, this.InventurItem, this.TableMode, false);
        }

        /// <summary>
        /// löscht MDE Inventur Datensätze für zugehörige Zählliste
        /// </summary>
        public void DeleteMdeInventurData()
        {
            // Orphaned rows are removed for the whole Mandant on every call, even when this count
            // list has no positive id.
            MdeInventurData.DeleteNotExistingInventur(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), this.Mandant.Id);

            if (this.InventurItem.ZaehllisteID <= 0)
                return;

            MdeInventurData.Delete(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), this.Mandant.Id, this.InventurItem.ZaehllisteID);
        }


        /// <summary>
        /// Setzt den Artikelbestand nach der Eröffnung für Inventurmethode permanente Inventur im Quell-Inventurstand auf 0
        /// </summary>
        /// <param name="historieMoving">Entscheidungsparameter, ob die Historiendaten verschoben (true) oder kopiert (false) werden sollen</param>
        public void ResetInventurPermanent(bool historieMoving)
        {
            // Runs only for a saved count list whose stored method is PermanenteInventur. Every
            // other method returns without changes.
            if (this.InventurItem.ZaehllisteID <= 0 || this.InventurItem.UserDefinedFields["USER_MDEInventurmethode"].Value.ToInt16() != (short)MdeInventurTyp.PermanenteInventur)
                return;

            // The reset returns the item as it was before the history step. Its ZaehllisteID is
            // passed next to the current id to refresh the MDE storage place rows.
            var itemBeforeHistorie = InventurBelegData.ResetInventurPermanent(this.Mandant, this.InventurItem, historieMoving);

            // MDE-Zählisten-Inventur-Stich-Werte
            MdeInventurData.RefreshInventurLagerplaetze(this.Mandant.MainDevice.RealConnection(), this.Mandant.MainDevice.RealTransaction(), this.Mandant.Id, this.InventurItem.ZaehllisteID, itemBeforeHistorie.ZaehllisteID);
        }

        /// <summary>
        /// Update USER_MDEZeit für Historie-Sätze und aktualisiere die Historieperioden Summe
        /// </summary>
        public void RefreshDataAfterHistorieInsert()
        {
            // The steps run in this order: switch the mode, re-save the settings, copy the MDE
            // fields into history, then delete this list's MDE rows unless the method is
            // PermanenteInventur.
            if (this.InventurItem.ZaehllisteID <= 0)
                return;

            // The switch to Historie is permanent for this instance. The following save therefore
            // targets the history table and skips the Standard-only stock refresh.
            this.TableMode = InventurTableMode.Historie;

            // The config is rebuilt from the stored user fields and the NVE flag is inverted back.
            // A stored USER_OhneNVEBehandlung of false becomes MdeInventurBehandlungNVE true and
            // is written again as false.
            var config = new InventurEroeffnungConfig
            {
                ZaehllisteId = this.InventurItem.ZaehllisteID,
                MdeInventurmethode = (MdeInventurTyp)this.InventurItem.UserDefinedFields["USER_MDEInventurmethode"].Value.ToInt16(),
                MdeInventurBehandlungNVE = !this.InventurItem.UserDefinedFields["USER_OhneNVEBehandlung"].Value.ToBoolean()
            };

            // MDE_Inventurmethode und MDE_BehandlungNVE setzen
            SetInventurMdeProperties(config);

            // Update MDEZeit
            UpdateHistorieInventurPosMdeUserFields();

            // MDE-Zählisten löschen
            if (config.MdeInventurmethode != MdeInventurTyp.PermanenteInventur)
                DeleteMdeInventurData();
        }

        /// <summary>
        /// Kopiert das InventurItem
        /// </summary>
        /// <param name="item"></param>
        /// <param name="platzId"></param>
        /// <returns></returns>
        private MdeInventurItem GetNewMdeInventurItem(InventurBelegItem item, int platzId)
        {
            // The row carries this manager's Mandant id rather than the item's, together with the
            // count list identity and one storage place id.
            return new MdeInventurItem
            {
                Mandant = this.Mandant.Id,
                ZaehllisteID = item.ZaehllisteID,
                Zaehlliste = item.Zaehlliste,
                Jahr = item.Jahr,
                PlatzID = platzId
            };
        }

        /// <summary>
        /// Aktualisiert die UserFielder MDEZeit, MDEBearbeiter, MDEGeraetName in der Historietabelle
        /// </summary>
        private void UpdateHistorieInventurPosMdeUserFields()
        {
            if (this.InventurItem.ZaehllisteID <= 0)
                return;

            // Copies MDE time, editor and device name from the live positions to the history rows
            // matched by Mandant, count list and Position. History rows without a live counterpart
            // keep their values.
            var updateSql = @"update ivph
                            set USER_MDEZeit = ivp.USER_MDEZeit, USER_MDEBearbeiter = ivp.USER_MDEBearbeiter, USER_MDEGeraetName = ivp.USER_MDEGeraetName
                            from KHKIVBelegePositionenHistorie ivph
                            inner join KHKIVBelegePositionen ivp on ivp.Mandant = ivph.Mandant and ivp.ZaehllisteID = ivph.ZaehllisteID and ivp.[Position] = ivph.[Position]
                            where ivp.Mandant = @Mandant and ivp.ZaehllisteID = @ZaehllisteID";

            this.Mandant.MainDevice.Execute(updateSql, new { Mandant = this.Mandant.Id, ZaehllisteID = this.InventurItem.ZaehllisteID });
        }
    }
}
