/*
 * Collects article labels from sales documents, production orders, stock postings, production
 * feedback, charge or serial selections, variants and article ranges, stores them under a print
 * job and then prints them. Most Prepare paths look up label configs through EtikettConfigData.Get
 * and derive a label count from a quantity. They then build a DruckArtikelItem through
 * DruckArtikelItem.Get and queue it through AddEtikett into DruckEtiketten. ExecutePrepare inserts
 * only the entries queued since its previous run, creating the print job and connection id on
 * first use. Print then runs the report once per distinct report and printer pair and flags those
 * rows as printed.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Renlarex.Core.Data;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.Client;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Print;
using belnetor.Sage100.Wawi.Etikettierung.Data;
using belnetor.Sage100.Wawi.Etikettierung.Entities;
using belnetor.Sage100.Wawi.Etikettierung.Helper;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using Beleg = Renlarex.OfficeLine.Wawi.BelegEngine.Beleg;
using BelegPosition = Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition;
using FaBeleg = Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg;
using FaBelegPosition = Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition;
using ArtikelData = belnetor.Sage100.Wawi.Etikettierung.Data.ArtikelData;

namespace belnetor.Sage100.Wawi.Etikettierung.BusinessLogic
{
    /// <summary>
    /// Holds one growing label queue per instance. The usual order is a constructor, optionally
    /// Initialize, one or more Prepare calls, ExecutePrepare, and then Print. The document-based
    /// Prepare overloads call ExecutePrepare themselves. Prepare(DruckArtikelItem, ...) and the
    /// collection, range and single-article overloads only queue labels, so the caller must run
    /// ExecutePrepare before Print. Otherwise no job exists and no rows are written.
    /// </summary>
    public class EtikettenDruckManager
    {
        #region Fields
        /// <summary>
        /// Company context used for every database connection, transaction and property lookup. It
        /// stays null with the parameterless constructor, so that instance cannot run any Prepare
        /// or Print path.
        /// </summary>
        private readonly Mandant _mandant;
        private readonly string _username;
        /// <summary>
        /// Resolved once from the user name in the constructors and used only when ExecutePrepare
        /// creates the print job.
        /// </summary>
        private readonly string _mitarbeiternummer;
        /// <summary>
        /// Set only through Initialize. When true, article-based Prepare overloads build one label
        /// without an EAN instead of one label per EAN entry.
        /// </summary>
        private bool _nurStandardEan = false;
        /// <summary>
        /// Stays 0 until ExecutePrepare takes the multi-user connection id, or until Print is given
        /// explicit ids. It is passed to the insert and to the report parameters so that rows from
        /// different connections can be told apart.
        /// </summary>
        private int _connId = 0;
        /// <summary>
        /// Label mode passed to config lookups, count calculation and item building. The
        /// three-argument constructor leaves it at its default value.
        /// </summary>
        private readonly EtikettModes _etikettMode;
        /// <summary>
        /// Chooses how AddEtikett queues a config. False splits a count of N into N single entries;
        /// true queues one entry that keeps the full count and is flagged temporary.
        /// </summary>
        private bool _istTemporaer = false;

        /// <summary>
        /// Queue of labels in insertion order. ExecutePrepare and Print both read it, and it is
        /// only appended to, never cleared, within this class.
        /// </summary>
        private List<DruckArtikelItem> _druckEtiketten = null;
        /// <summary>
        /// Created lazily by ExecutePrepare or loaded by Print. Its Id is what the report receives,
        /// so Print dereferences it and needs it to be set.
        /// </summary>
        private DruckJobItem _druckJob = null;
        /// <summary>
        /// Number of queue entries already inserted into the database. It lets ExecutePrepare skip
        /// them when it runs again on the same instance.
        /// </summary>
        private int _anzahlEingefuegt = 0;
        #endregion

        #region Properties
        /// <summary>
        /// Created on first access, so callers always get a list and AddEtikett can append without
        /// a null check.
        /// </summary>
        public List<DruckArtikelItem> DruckEtiketten { get { if (_druckEtiketten == null) _druckEtiketten = new List<DruckArtikelItem>(); return _druckEtiketten; } }
        public DruckJobItem DruckJob { get { return _druckJob; } }
        public int ConnId { get { return _connId; } }
        #endregion

        #region Constructor
        /// <summary>
        /// Erzeugt den Druckmanager ohne irgendwelche Initialisierung.
        /// Initialisieren muss man bei Verwendung von Etiketten mit Variablen zusätzlich mit Initialize()
        /// ansonsten reicht Verwendung der ersten beiden Funktionen
        /// </summary>
        public EtikettenDruckManager()
        {
            _istTemporaer = false;
        }
        /// <summary>
        /// Full constructor that fixes company, user, employee number, label mode and temporary
        /// flag for the lifetime of the instance.
        /// </summary>
        public EtikettenDruckManager(Mandant mandant, string username, EtikettModes etikettMode, bool istTemporaer = false)
        {
            _mandant = mandant;
            _username = username;
            _mitarbeiternummer = _mandant.GetMitarbeiternummer(username);
            _etikettMode = etikettMode;
            _istTemporaer = istTemporaer;
        }

        /// <summary>
        /// Same as the full constructor but without a label mode. Config lookups and item building
        /// then run with the default EtikettModes value.
        /// </summary>
        public EtikettenDruckManager(Mandant mandant, string username, bool istTemporaer = false)
        {
            _mandant = mandant;
            _username = username;
            _mitarbeiternummer = _mandant.GetMitarbeiternummer(username);
            _istTemporaer = istTemporaer;
        }
        #endregion

        #region Methods
        /// <summary>
        /// Must run before the article, variant or charge Prepare overloads for the EAN choice to
        /// take effect, because they read _nurStandardEan at queue time.
        /// </summary>
        public void Initialize(bool nurStandardEan)
        {
            _nurStandardEan = nurStandardEan;
        }

        /// <summary>
        /// Queues a ready-made item against each given config. A null item is ignored. It does not
        /// call ExecutePrepare.
        /// </summary>
        public void Prepare(DruckArtikelItem druckArtikelItem, List<EtikettConfig> config)
        {
            if (druckArtikelItem == null) return;
            AddEtikett(druckArtikelItem, config);
        }

        /// <summary>
        /// Builds labels for every article position of a sales document and writes them to the
        /// database at the end through ExecutePrepare.
        /// </summary>
        public void Prepare(Beleg beleg)
        {
            try
            {
                DruckArtikelItem tempItem = new DruckArtikelItem(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction());
                bool manPropReadStammdaten = MandantPropertyHelper.GetReadStammdaten(_mandant);
                // True only when the document's Erfassungsart is 4000 and the company property is
                // set. For any other Erfassungsart, bill-of-material positions are labelled as a
                // whole, not per component.
                bool manPropOhneNachfrageDrucken = (int)beleg.Erfassungsart == 4000 && _mandant.PropertyManager.GetValue(250200325).ToBoolean();
                bool manPropReadOnlyArtikelPreisVK = _mandant.PropertyManager.GetValue(250200310).ToBoolean();
                bool manPropAnzahlAenderbar = _mandant.PropertyManager.GetValue(250200307).ToBoolean();

                //Positions
                foreach (var position in beleg.Positionen.Where(p => p.Positionstyp == Renlarex.OfficeLine.Wawi.Tools.Positionstyp.Artikel))
                {
                    //Pruefen ob im Fenster Beleg aufrufen die Komponenten der Stuecklisten auch gedruckt werden sollen
                    if (position.Stuecklistentyp == Renlarex.OfficeLine.Wawi.Tools.Stuecklistentyp.Stueckliste && manPropOhneNachfrageDrucken)
                    {
                        //STÜCKLISTENMODUS -> jede Komponente als eigenständige Position drucken
                        foreach (var stueckliste in position.Stueckliste)
                        {
                            //Hinwies: Wenn Stuecklisten eine zeitliche unterBeschränkung haben, könnte die Konfig unter Umständen nicht gefunden werden (zb wenn nur Stueckliste 2 gültig aber Mögl.Artikelerfassung=Beleg in Erfassungmaske zugewiesen ist)
                            //--> kann man nur umgehen wenn man direkt bei Stuecklisten die Konfig prüft (allerdings ist die dann auch nicht einmal vorhanden im Beleg, kann man nicht entscheiden welche Stueckliste genommen werden sollte)
                            PrepareBelegPositionStueckliste(_mandant, beleg, position, stueckliste, manPropReadStammdaten, manPropReadOnlyArtikelPreisVK, manPropAnzahlAenderbar);
                        }
                    }
                    else
                    {
                        // Also used for bill-of-material positions when component printing is off,
                        // so the label is for the parent article.
                        PrepareBelegPosition(_mandant, beleg, position, manPropReadStammdaten);
                    }
                }

                //Etiketten vorbereiten
                ExecutePrepare();
            }
            catch (Exception ex)
            {
                // Rethrows unchanged, so no labels from a failing document are inserted because
                // ExecutePrepare is not reached.
                throw ex;
            }
        }

        /// <summary>
        /// Queues labels for one sales position. It loops over every config found for the article,
        /// variant and account, then over every storage location of the position. Each location
        /// yields one queued item per charge, per serial number or a single one, depending on the
        /// mode. An empty config result leaves the queue unchanged.
        /// </summary>
        private void PrepareBelegPosition(Mandant mandant, Beleg beleg, BelegPosition position, bool manPropReadStammdaten)
        {
            try
            {
                DruckArtikelItem tempItem = new DruckArtikelItem(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction());
                // The lookup is keyed by article number, variant handle and the document's
                // A0Konto, so the same article can get different labels for different accounts.
                var etikettConfigCol = belnetor.Sage100.Wawi.Etikettierung.Data.EtikettConfigData.Get(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, _username, _etikettMode, EtikettTypen.Artikel, manPropReadStammdaten, position.Artikelnummer, position.AuspraegungsHandle, beleg.A0Konto);
                if (etikettConfigCol == null || !etikettConfigCol.Any()) return;

                foreach (var etikettConfigItem in etikettConfigCol)
                {
                    foreach (LagerPosition lagerplatz in position.Lagerplatz)
                    {
                        // Empty collections replace null so that the charge and serial loops below
                        // can iterate without checks.
                        if (lagerplatz.ChargenCollection == null) lagerplatz.ChargenCollection = new ChargenEintragCollection();
                        if (lagerplatz.SeriennummernEintraege == null) lagerplatz.SeriennummernEintraege = new SeriennummernEintragCollection();

                        // The mode depends only on the position and company properties, not on the
                        // current location, so every location of a position is handled the same
                        // way.
                        var chargeSeriennriModus = GetChargeSeriennummernModus(mandant, position);
                        switch (chargeSeriennriModus)
                        {
                            case ChargeSerienNrModes.Charge:
                                foreach (ChargenEintrag charge in lagerplatz.ChargenCollection)
                                {
                                    // The shared config's Anzahl is overwritten for each charge
                                    // before queuing. AddEtikett reads it immediately, so every
                                    // charge gets a count based on its own quantity.
                                    etikettConfigItem.Anzahl = belnetor.Sage100.Wawi.Etikettierung.Data.EtikettConfigData.GetEtikettenAnzahl(etikettConfigItem, _etikettMode, charge.Menge, false);
                                    // A non-empty USER_AnzahlEtiketten user field on the position
                                    // replaces the computed count for every charge. For example, a
                                    // value of 3 gives 3 labels per charge, whatever the charge
                                    // quantity.
                                    if(!string.IsNullOrEmpty(ConversionHelper.ToString(position.get_UserDefinedProperty("USER_AnzahlEtiketten"))))  etikettConfigItem.Anzahl = position.get_UserDefinedProperty("USER_AnzahlEtiketten").ToInt32();
                                    AddEtikett(tempItem.Get(mandant, beleg, position, lagerplatz, charge, null, _username, _etikettMode, chargeSeriennriModus), etikettConfigItem);
                                }
                                break;
                            case ChargeSerienNrModes.Seriennummer:
                                foreach (SeriennummernEintrag seriennummer in lagerplatz.SeriennummernEintraege)
                                {
                                    // Each serial number counts as quantity 1, so the label count
                                    // comes from the config for a single unit.
                                    etikettConfigItem.Anzahl = belnetor.Sage100.Wawi.Etikettierung.Data.EtikettConfigData.GetEtikettenAnzahl(etikettConfigItem, _etikettMode, 1, false);
                                    AddEtikett(tempItem.Get(mandant, beleg, position, lagerplatz, null, seriennummer, _username, _etikettMode, chargeSeriennriModus), etikettConfigItem);
                                }
                                break;
                            case ChargeSerienNrModes.Keine:
                                // Without charges or serials the count is based on the whole
                                // position quantity. The same user-field override applies, and one
                                // item is queued per location.
                                etikettConfigItem.Anzahl = belnetor.Sage100.Wawi.Etikettierung.Data.EtikettConfigData.GetEtikettenAnzahl(etikettConfigItem, _etikettMode, position.Menge, false);
                                if (!string.IsNullOrEmpty(ConversionHelper.ToString(position.get_UserDefinedProperty("USER_AnzahlEtiketten"))))  etikettConfigItem.Anzahl = position.get_UserDefinedProperty("USER_AnzahlEtiketten").ToInt32();
                                AddEtikett(tempItem.Get(mandant, beleg, position, lagerplatz, null, null, _username, _etikettMode, chargeSeriennriModus), etikettConfigItem);
                                break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Queues labels for one bill-of-material component, then recurses into its sub-components.
        /// The return on an empty config result comes before the recursion, so sub-components of a
        /// component without any label config are skipped as well.
        /// </summary>
        private void PrepareBelegPositionStueckliste(Mandant mandant, Beleg beleg, BelegPosition position, BelegStueckliste stueckliste, bool manPropReadStammdaten, bool manPropOhneNachfrageDrucken, bool manPropAnzahlAenderbar)
        {
            try
            {
                DruckArtikelItem tempItem = new DruckArtikelItem(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction());
                // Uses the component's own article number and variant but the parent document's
                // A0Konto for the config lookup.
                var etikettConfigCol = belnetor.Sage100.Wawi.Etikettierung.Data.EtikettConfigData.Get(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, _username, _etikettMode, EtikettTypen.Artikel, manPropReadStammdaten, stueckliste.Artikelnummer, stueckliste.AuspraegungsHandle, beleg.A0Konto);
                if (etikettConfigCol == null || !etikettConfigCol.Any()) return;

                foreach (var etikettConfigItem in etikettConfigCol)
                {
                    foreach (LagerPosition lagerplatz in stueckliste.Lagerplatz)
                    {
                        // The mode is taken from the component's own charge and serial
                        // requirements, while the parent position's document decides which
                        // thresholds apply.
                        var chargeSeriennriModus = GetChargeSeriennummernModus(mandant, position, stueckliste);
                        switch (chargeSeriennriModus)
                        {
                            case ChargeSerienNrModes.Charge:
                                foreach (ChargenEintrag charge in lagerplatz.ChargenCollection)
                                {
                                    // Count per charge, derived from the charge quantity. Unlike
                                    // the plain position path, there is no user-field override
                                    // here.
                                    etikettConfigItem.Anzahl = belnetor.Sage100.Wawi.Etikettierung.Data.EtikettConfigData.GetEtikettenAnzahl(etikettConfigItem, _etikettMode, charge.Menge, false);
                                    AddEtikett(tempItem.Get(mandant, beleg, position, stueckliste, lagerplatz, charge, null, _username, _etikettMode, chargeSeriennriModus), etikettConfigItem);
                                }
                                break;
                            case ChargeSerienNrModes.Seriennummer:
                                foreach (SeriennummernEintrag seriennummer in lagerplatz.SeriennummernEintraege)
                                {
                                    etikettConfigItem.Anzahl = belnetor.Sage100.Wawi.Etikettierung.Data.EtikettConfigData.GetEtikettenAnzahl(etikettConfigItem, _etikettMode, 1, false);
                                    AddEtikett(tempItem.Get(mandant, beleg, position, stueckliste, lagerplatz, null, seriennummer, _username, _etikettMode, chargeSeriennriModus), etikettConfigItem);
                                }
                                break;
                            case ChargeSerienNrModes.Keine:
                                // Without charges or serials the count comes from the component's
                                // MengeBasis, not from the parent position quantity.
                                etikettConfigItem.Anzahl = belnetor.Sage100.Wawi.Etikettierung.Data.EtikettConfigData.GetEtikettenAnzahl(etikettConfigItem, _etikettMode, stueckliste.MengeBasis, false);
                                AddEtikett(tempItem.Get(mandant, beleg, position, stueckliste, lagerplatz, null, null, _username, _etikettMode, chargeSeriennriModus), etikettConfigItem);
                                break;
                        }
                    }
                }

                //SubStuecklisten
                foreach (var stueckliste2 in stueckliste.Stuecklisten)
                {
                    // Depth-first walk: a component's labels are queued before those of its
                    // sub-components, so the queue order follows the structure.
                    PrepareBelegPositionStueckliste(mandant, beleg, position, stueckliste2, manPropReadStammdaten, manPropOhneNachfrageDrucken, manPropAnzahlAenderbar);
                }

            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Convenience overload that passes 0 as price and an empty currency code. The full
        /// overload treats those as "keep the values DruckArtikelItem.Get produced".
        /// </summary>
        public void Prepare(ChargeSerienNrItemCollection chargenSerienNrCol, string kto, string ktoVkPreis, decimal mengeAufEtikett, string referenznummerAufEtikett, string referenzzeichenAufEtikett, IEnumerable<EtikettConfig> config)
        {
            Prepare(chargenSerienNrCol, kto, ktoVkPreis, 0, "", mengeAufEtikett, referenznummerAufEtikett, referenzzeichenAufEtikett, config);
        }

        /// <summary>
        /// Ermittelt die notwendige Etikettendaten und bereitet sie zum Druck vor
        /// </summary>
        /// <param name="chargenSerienNrCol"></param>
        /// <param name="einzelpreis">just for better performance</param>
        public void Prepare(ChargeSerienNrItemCollection chargenSerienNrCol, string kto, string ktoVkPreis, decimal einzelpreis, string wkz, decimal mengeAufEtikett, string referenznummerAufEtikett, string referenzzeichenAufEtikett, IEnumerable<EtikettConfig> config)
        {
            // Builds one label item per charge or serial entry and queues it. It does not call
            // ExecutePrepare.
            DruckArtikelItem tempItem = new DruckArtikelItem(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction());
            foreach (ChargeSerienNrItem chargeSerienNrItem in chargenSerienNrCol)
            {
                var druckItem = tempItem.Get(_mandant, chargeSerienNrItem, _username, kto, ktoVkPreis, _nurStandardEan, _etikettMode);
                // A price of 0 never overrides, so an intended price of zero cannot be forced
                // through this parameter.
                if (einzelpreis != 0m)
                {
                    druckItem.Einzelpreis = einzelpreis;
                    druckItem.EinzelpreisEW = einzelpreis;
                }
                // Whitespace-only codes are ignored like empty ones.
                if (!String.IsNullOrWhiteSpace(wkz))
                {
                    druckItem.Wkz = wkz;
                    druckItem.WkzEW = wkz;
                }
                // The detail block carries the quantity, company id and reference values printed
                // on the label. It is attached after Get, so it replaces whatever Get set there.
                druckItem.DruckEtikettDetails = new DruckArtikelItemDetailItem(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction()) { Menge = mengeAufEtikett, Mandant = _mandant.Id, Referenznummer = referenznummerAufEtikett, Referenzzeichen = referenzzeichenAufEtikett };
                // A charge or serial item with its own config id is labelled only with that
                // config. If the id is not found in the list, no label is queued for the item.
                if (chargeSerienNrItem.ConfigId > 0) { var configItem = config.FirstOrDefault(p => p.Id == chargeSerienNrItem.ConfigId); if (configItem != null) AddEtikett(druckItem, configItem); }
                else AddEtikett(druckItem, config);
            }

        }
        /// <summary>
        /// Ermittelt die notwendige Etikettendaten und bereitet sie zum Druck vor
        /// </summary>
        public void Prepare(VariantenItemCollection variantenItemCol, string kto, string ktoVkPreis, decimal mengeAufEtikett, string referenznummerAufEtikett, string referenzzeichenAufEtikett, IEnumerable<EtikettConfig> config)
        {
            // Queues one item per variant against every config, with the same detail block for
            // each. It does not call ExecutePrepare.
            DruckArtikelItem tempItem = new DruckArtikelItem(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction());
            foreach (VariantenItem varianteItem in variantenItemCol)
            {
                var druckItem = tempItem.Get(_mandant, varianteItem, _username, kto, ktoVkPreis, _nurStandardEan, _etikettMode);
                druckItem.DruckEtikettDetails = new DruckArtikelItemDetailItem(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction()) { Menge = mengeAufEtikett, Mandant = _mandant.Id, Referenznummer = referenznummerAufEtikett, Referenzzeichen = referenzzeichenAufEtikett };
                AddEtikett(druckItem, config);
            }
        }

        /// <summary>
        /// Ermittelt die notwendige Etikettendaten und bereitet sie zum Druck vor
        /// </summary>
        public void Prepare(string artikelnummerVon, string artikelnummerBis, string artikelgruppeVon, string artikelgruppeBis, string artikelgruppeSelect, string kto, string ktoVkPreis, decimal mengeAufEtikett, string referenznummerAufEtikett, string referenzzeichenAufEtikett, IEnumerable<EtikettConfig> config)
        {
            // Queues labels for every article in the given number and group ranges, using 0 as the
            // variant id. It does not call ExecutePrepare.
            DruckArtikelItem tempItem = new DruckArtikelItem(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction());
            var artikelItemList = ArtikelData.GetList(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _mandant.Id, artikelnummerVon, artikelnummerBis, 0, artikelgruppeSelect, artikelgruppeVon, artikelgruppeBis);

            foreach (var artikelItem in artikelItemList)
            {
                // Without the standard-EAN flag there is one label set per EAN entry, so an
                // article with 3 EANs and 2 configs yields 6 queue calls. An article with no EAN
                // entries yields none.
                if (!_nurStandardEan)
                {
                    foreach (var artikelEanItem in artikelItem.ArtikelEan)
                    {
                        var druckItem = tempItem.Get(_mandant, artikelItem, _username, kto, ktoVkPreis, _nurStandardEan, _etikettMode, artikelEanItem.EANNummer);
                        // A0Empfaenger is filled with the account here, unlike in the charge and
                        // variant overloads.
                        druckItem.DruckEtikettDetails = new DruckArtikelItemDetailItem(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction()) { Menge = mengeAufEtikett, A0Empfaenger = kto, Mandant = _mandant.Id, Referenznummer = referenznummerAufEtikett, Referenzzeichen = referenzzeichenAufEtikett };
                        AddEtikett(druckItem, config);
                    }
                }
                else
                {
                    // Passing null as EAN leaves the choice of EAN to DruckArtikelItem.Get under
                    // the standard-EAN flag.
                    var druckItem = tempItem.Get(_mandant, artikelItem, _username, kto, ktoVkPreis, _nurStandardEan, _etikettMode, null);
                    druckItem.DruckEtikettDetails = new DruckArtikelItemDetailItem(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction()) { Menge = mengeAufEtikett, A0Empfaenger = kto, Mandant = _mandant.Id, Referenznummer = referenznummerAufEtikett, Referenzzeichen = referenzzeichenAufEtikett };
                    AddEtikett(druckItem, config);
                }
            }
        }

        /// <summary>
        /// Ermittelt die notwendige Etikettendaten und bereitet sie zum Druck vor
        /// </summary>
        public void Prepare(string artikelnummer, int auspraegungId, string kto, string ktoVkPreis, decimal mengeAufEtikett, string referenznummerAufEtikett, string referenzzeichenAufEtikett, IEnumerable<EtikettConfig> config)
        {
            // Same as the range overload but for one article and variant. The lookup uses the
            // article number as both bounds and takes the first match.
            DruckArtikelItem tempItem = new DruckArtikelItem(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction());
            var artikelItem = ArtikelData.GetList(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _mandant.Id, artikelnummer, artikelnummer, auspraegungId, string.Empty, string.Empty, string.Empty).FirstOrDefault();
            // An unknown article or variant queues nothing and raises no error.
            if (artikelItem == null) return;

            if (!_nurStandardEan)
            {
                foreach (var artikelEanItem in artikelItem.ArtikelEan)
                {
                    var druckItem = tempItem.Get(_mandant, artikelItem, _username, kto, ktoVkPreis, _nurStandardEan, _etikettMode, artikelEanItem.EANNummer);
                    druckItem.DruckEtikettDetails = new DruckArtikelItemDetailItem(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction()) { Menge = mengeAufEtikett, A0Empfaenger = kto, Mandant = _mandant.Id, Referenznummer = referenznummerAufEtikett, Referenzzeichen = referenzzeichenAufEtikett };
                    AddEtikett(druckItem, config);
                }
            }
            else
            {
                var druckItem = tempItem.Get(_mandant, artikelItem, _username, kto, ktoVkPreis, _nurStandardEan, _etikettMode, null);
                druckItem.DruckEtikettDetails = new DruckArtikelItemDetailItem(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction()) { Menge = mengeAufEtikett, A0Empfaenger = kto, Mandant = _mandant.Id, Referenznummer = referenznummerAufEtikett, Referenzzeichen = referenzzeichenAufEtikett };
                AddEtikett(druckItem, config);
            }
        }

        /// <summary>
        /// Queues labels for a production order's header article and, if requested, for its
        /// material positions, then inserts them. The given mode and mandant.Benutzer.Name are used
        /// for the lookup instead of the instance's mode and user name.
        /// </summary>
        public void PrepareFaBeleg(Mandant mandant, FaBeleg beleg, bool mitStruktur, EtikettModes etikettMode)
        {
            try
            {
                DruckArtikelItem tempItem = new DruckArtikelItem(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction());
                List<EtikettConfig> etikettConfigCol = new List<EtikettConfig>();

                var manPropReadStammdaten = MandantPropertyHelper.GetReadStammdaten(mandant);

                // No account is passed, so only configs that do not depend on an account can
                // match.
                etikettConfigCol = belnetor.Sage100.Wawi.Etikettierung.Data.EtikettConfigData.Get(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, mandant.Benutzer.Name, etikettMode, EtikettTypen.Artikel, manPropReadStammdaten, beleg.Artikelnummer, beleg.AuspraegungsHandle, string.Empty).ToList();
                // Every config's count is derived from the order's Fertigungsmenge. An empty
                // config list simply queues nothing.
                etikettConfigCol.ForEach(p => p.Anzahl = belnetor.Sage100.Wawi.Etikettierung.Data.EtikettConfigData.GetEtikettenAnzahl(p, etikettMode, beleg.Fertigungsmenge, false));
                AddEtikett(tempItem.Get(mandant, beleg, _username, etikettMode), etikettConfigCol);

                //Prepare Etiketten of Positionen im Struktur if selected
                if (mitStruktur) PrepareFaPositionen(mandant, beleg, etikettMode);

                //Etiketten vorbereiten
                ExecutePrepare();
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Queues labels for each material position of a production order. It does not call
        /// ExecutePrepare, because PrepareFaBeleg does that after both parts are queued.
        /// </summary>
        private void PrepareFaPositionen(Mandant mandant, FaBeleg beleg, EtikettModes etikettMode)
        {
            try
            {
                DruckArtikelItem tempItem = new DruckArtikelItem(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction());
                List<EtikettConfig> etikettConfigCol = new List<EtikettConfig>();
                var manPropReadStammdaten = MandantPropertyHelper.GetReadStammdaten(mandant);

                // Only material positions are labelled; other position types of the order are
                // skipped.
                foreach (FaBelegPosition position in beleg.Positionen.Where(p => p.PositionType == PositionstypBelegposition.Materialposition))
                {
                    // Configs are looked up with the fixed mode FaMaterialPosition and the
                    // position's RessourceNummer as article number, while the count below is
                    // computed with the mode passed in.
                    etikettConfigCol = belnetor.Sage100.Wawi.Etikettierung.Data.EtikettConfigData.Get(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, mandant.Benutzer.Name, EtikettModes.FaMaterialPosition, EtikettTypen.Artikel, manPropReadStammdaten, position.RessourceNummer, position.AuspraegungsHandle, string.Empty).ToList();
                    // Count is based on the position's own Fertigungsmenge.
                    etikettConfigCol.ForEach(p => p.Anzahl = belnetor.Sage100.Wawi.Etikettierung.Data.EtikettConfigData.GetEtikettenAnzahl(p, etikettMode, position.Fertigungsmenge, false));
                    AddEtikett(tempItem.Get(mandant, beleg, position, _username, etikettMode), etikettConfigCol);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Queues labels for a stock posting and inserts them. One company property decides whether
        /// charges or serial numbers get their own labels; otherwise one item covers the whole
        /// posted quantity.
        /// </summary>
        public void Prepare(Mandant mandant, LagerplatzBuchung buchung)
        {
            try
            {
                DruckArtikelItem tempItem = new DruckArtikelItem(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction());
                var manPropReadStammdaten = MandantPropertyHelper.GetReadStammdaten(mandant);
                var manPropDruckEtikettBeiLagerSerieFa = mandant.PropertyManager.GetValue(250200321).ToBoolean();

                // An empty config result returns before anything is queued or inserted.
                var etikettConfigCol = belnetor.Sage100.Wawi.Etikettierung.Data.EtikettConfigData.Get(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, _username, _etikettMode, EtikettTypen.Artikel, manPropReadStammdaten, buchung.Artikelnummer, buchung.AuspraegungsHandle, string.Empty);
                if (etikettConfigCol == null || !etikettConfigCol.Any()) return;

                var artikel = mandant.MainDevice.Entities.Artikel.GetItem(buchung.Artikelnummer, mandant.Id);
                // Charge requirement is checked before serial requirement, so an article that
                // requires both is labelled per charge.
                if (manPropDruckEtikettBeiLagerSerieFa && artikel.ChargenpflichtValue > 0)
                {
                    foreach (var charge in buchung.ChargenCollection)
                    {
                        // Each charge's quantity sets the count on every config before that
                        // charge's item is queued.
                        etikettConfigCol.ForEach(p => p.Anzahl = belnetor.Sage100.Wawi.Etikettierung.Data.EtikettConfigData.GetEtikettenAnzahl(p, _etikettMode, charge.Menge, false));
                        AddEtikett(tempItem.Get(mandant, buchung, charge, null, _username, _etikettMode, ChargeSerienNrModes.Charge), etikettConfigCol);
                    }
                }
                else if (manPropDruckEtikettBeiLagerSerieFa && artikel.NachweispflichtValue > 0)
                {
                    // The counts are not recomputed here, so each serial number uses the Anzahl
                    // values the configs had when returned by the lookup.
                    foreach (var seriennr in buchung.SerienNummernCollection)
                    {
                        AddEtikett(tempItem.Get(mandant, buchung, null, seriennr, _username, _etikettMode, ChargeSerienNrModes.Seriennummer), etikettConfigCol);
                    }
                }
                else
                {
                    // Without charges or serials, or with the property off, the count comes from
                    // MengeLager.
                    etikettConfigCol.ForEach(p => p.Anzahl = belnetor.Sage100.Wawi.Etikettierung.Data.EtikettConfigData.GetEtikettenAnzahl(p, _etikettMode, buchung.MengeLager, false));
                    AddEtikett(tempItem.Get(mandant, buchung, null, null, _username, _etikettMode, ChargeSerienNrModes.Keine), etikettConfigCol);
                }

                //Etiketten vorbereiten
                ExecutePrepare();
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Queues labels for a production feedback entry per storage location and inserts them.
        /// Config lookup uses the receiving account of the sales document that caused the order, or
        /// an empty string if there is none.
        /// </summary>
        public void PrepareRueckmeldung(Mandant mandant, FaBeleg beleg, Rueckmeldung rueckmeldung)
        {
            try
            {
                var manPropReadStammdaten = MandantPropertyHelper.GetReadStammdaten(mandant);
                string bedarfsverursacherVKBeleg = GetFaBelegBedarfsverursacherVKBeleg(mandant, beleg);

                DruckArtikelItem tempItem = new DruckArtikelItem(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction());
                var etikettConfigCol = belnetor.Sage100.Wawi.Etikettierung.Data.EtikettConfigData.Get(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, _username, _etikettMode, EtikettTypen.Artikel, manPropReadStammdaten, rueckmeldung.Artikelnummer, rueckmeldung.AuspraegungsHandle, bedarfsverursacherVKBeleg);
                if (etikettConfigCol == null || !etikettConfigCol.Any()) return;

                foreach (LagerPosition lagerplatz in rueckmeldung.Lagerplaetze)
                {
                    if (lagerplatz.ChargenCollection == null) lagerplatz.ChargenCollection = new ChargenEintragCollection();
                    if (lagerplatz.SeriennummernEintraege == null) lagerplatz.SeriennummernEintraege = new SeriennummernEintragCollection();

                    // The mode depends only on the feedback entry, so it is the same for every
                    // location.
                    var chargeSeriennriModus = GetChargeSeriennummernModus(mandant, rueckmeldung);
                    switch (chargeSeriennriModus)
                    {
                        case ChargeSerienNrModes.Charge:
                            foreach (ChargenEintrag charge in lagerplatz.ChargenCollection)
                            {
                                // Count per charge from the charge quantity, set on all configs
                                // before that charge is queued.
                                etikettConfigCol.ForEach(p => p.Anzahl = belnetor.Sage100.Wawi.Etikettierung.Data.EtikettConfigData.GetEtikettenAnzahl(p, _etikettMode, charge.Menge, false));
                                AddEtikett(tempItem.Get(mandant, beleg, rueckmeldung, lagerplatz, charge, null, _username, _etikettMode, chargeSeriennriModus), etikettConfigCol);
                            }
                            break;
                        case ChargeSerienNrModes.Seriennummer:
                            foreach (SeriennummernEintrag seriennummer in lagerplatz.SeriennummernEintraege)
                            {                               
                                // Serial labels reuse the counts left from the lookup or from an
                                // earlier branch; they are not recomputed per serial.
                                AddEtikett(tempItem.Get(mandant, beleg, rueckmeldung, lagerplatz, null, seriennummer, _username, _etikettMode, chargeSeriennriModus), etikettConfigCol);
                            }
                            break;
                        case ChargeSerienNrModes.Keine:
                            // Count from the location's quantity, so two locations with 5 and 3
                            // units are counted separately.
                            etikettConfigCol.ForEach(p => p.Anzahl = belnetor.Sage100.Wawi.Etikettierung.Data.EtikettConfigData.GetEtikettenAnzahl(p, _etikettMode, lagerplatz.Menge, false));
                            AddEtikett(tempItem.Get(mandant, beleg, rueckmeldung, lagerplatz, null, null, _username, _etikettMode, chargeSeriennriModus), etikettConfigCol);
                            break;
                    }
                }

                //Etiketten vorbereiten
                ExecutePrepare();
            }
            catch (Exception ex)
            {
                // Logs the message and stack trace before rethrowing, which is the only Prepare
                // path here that logs.
                TraceLog.LogError("ERROR EtikettenDruckManager.PrepareRueckmeldung: " + ex.Message + " StackTrace:" + ex.StackTrace);
                throw ex;
            }
        }

        /// <summary>
        /// Writes the labels queued since the last call to the database under the print job. Does
        /// nothing when no new label is queued, so no job is created in that case.
        /// </summary>
        public void ExecutePrepare()
        {
            //prepare druck (cleanup, check entry)
            if (DruckEtiketten.Count <= _anzahlEingefuegt) return;
            // The job is created once per instance, so every later ExecutePrepare and Print on the
            // same instance uses the same job id.
            if (_druckJob == null) _druckJob = DruckJobData.Create(_mandant.Id, _mitarbeiternummer);
            if (_connId <= 0) _connId = _mandant.MultiUserServiceMain.ConnectionId;

            // All queued labels are flagged before the insert, including those already inserted by
            // an earlier ExecutePrepare on the same manager, and only the labels queued since the
            // last call are inserted.
            DruckEtiketten.ForEach(p => p.IstGedruckt = true);
            // Example: a first call with 4 queued entries inserts all 4 and sets the counter to 4.
            // After 2 more are queued, the next call skips 4 and inserts only the 2 new ones.
            var neueEtiketten = DruckEtiketten.Skip(_anzahlEingefuegt).ToList();
            EtikettenDruckData.Insert(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), ConnId, _mandant.Id, neueEtiketten, DruckJob);
            _anzahlEingefuegt = DruckEtiketten.Count;
        }

        /// <summary>
        /// Queues the item once for each config in order; an empty config sequence queues nothing.
        /// </summary>
        private void AddEtikett(DruckArtikelItem etikett, IEnumerable<EtikettConfig> config)
        {
            foreach (var etikettConfigItem in config)
            {
                AddEtikett(etikett, etikettConfigItem);
            }
        }

        /// <summary>
        /// Applies one config to the item and appends copies to the queue. The item is reconfigured
        /// through SetDruckConfig before each Clone, so the same source item can be reused across
        /// configs and charges by the callers.
        /// </summary>
        private void AddEtikett(DruckArtikelItem etikett, EtikettConfig configItem)
        {
            if (!_istTemporaer)
            {
                // I did not find an other way around of adding multiple labels if the count is bigger as one, so I have to remove amount from queue including DruckConfig
                for (int i = 1; i <= configItem.Anzahl; i++)
                {
                    // Example: Anzahl 3 gives three entries, each with a config copy whose Anzahl
                    // is 1. An Anzahl of 0 or below adds nothing.
                    var clonedConfigItem = configItem.Clone();
                    clonedConfigItem.Anzahl = 1;
                    etikett.SetDruckConfig(clonedConfigItem);
                    DruckEtiketten.Add(etikett.Clone());
                }
            }
            else
            {
                // Temporary mode queues a single entry with the config as given, keeping its full
                // count.
                etikett.IstTemporaer = _istTemporaer;
                etikett.SetDruckConfig(configItem);
                DruckEtiketten.Add(etikett.Clone());                
            }
        }

        /// <summary>
        /// Ermittelt den Modus für eingetragene Seriennummern/Chargen in vorgegebene Positionen unter Berücksichtigung der Mandantsparameter
        /// </summary>
        private ChargeSerienNrModes GetChargeSeriennummernModus(Mandant mandant, BelegPosition position)
        {
            // Returns Keine unless the parent document's Erfassungsart is 4100 or 4000 and the
            // matching company property is set.
            ChargeSerienNrModes mode = ChargeSerienNrModes.Keine;

            //Rechnung
            if ((int)position.Parent.Erfassungsart == 4100)
            {
                var manPropDruckEtikettBeiLagerSerieFa = mandant.PropertyManager.GetValue(250200319).ToBoolean();

                if (!manPropDruckEtikettBeiLagerSerieFa) return mode;
                // With Erfassungsart 4100 a requirement value of at least 2 is needed, and at
                // least one location must hold entries. For example, ChargenPflicht 1 with
                // SeriennummernPflicht 0 ends in Keine, because it fails the threshold of 2 and
                // has no serial requirement.
                if (position.ChargenPflicht == 0 && position.SeriennummernPflicht == 0) mode = ChargeSerienNrModes.Keine;
                else if (position.ChargenPflicht >= 2 && position.Lagerplatz.Count(p => p.ChargenCollection.Count > 0) > 0) mode = ChargeSerienNrModes.Charge;
                else if (position.SeriennummernPflicht >= 2 && position.Lagerplatz.Count(p => p.SeriennummernEintraege.Count > 0) > 0) mode = ChargeSerienNrModes.Seriennummer;
                else mode = ChargeSerienNrModes.Keine;
            }
            //Lieferschein
            else if ((int)position.Parent.Erfassungsart == 4000)
            {
                var manPropOhneNachfrageDrucken = mandant.PropertyManager.GetValue(250200320).ToBoolean();

                if (!manPropOhneNachfrageDrucken) return mode;
                // With Erfassungsart 4000 the threshold is 1, so the same ChargenPflicht 1
                // position with charge entries ends in Charge.
                if (position.ChargenPflicht == 0 && position.SeriennummernPflicht == 0) mode = ChargeSerienNrModes.Keine;
                else if (position.ChargenPflicht >= 1 && position.Lagerplatz.Count(p => p.ChargenCollection.Count > 0) > 0) mode = ChargeSerienNrModes.Charge;
                else if (position.SeriennummernPflicht >= 1 && position.Lagerplatz.Count(p => p.SeriennummernEintraege.Count > 0) > 0) mode = ChargeSerienNrModes.Seriennummer;
                else mode = ChargeSerienNrModes.Keine;
            }

            return mode;
        }

        /// <summary>
        /// Ermittelt den Modus für eingetragene Seriennummern/Chargen in vorgegebene Position unter Berücksichtigung der Mandantsparameter
        /// </summary>
        private ChargeSerienNrModes GetChargeSeriennummernModus(Mandant mandant, Rueckmeldung rueckmeldung)
        {
            // Unlike the position variant, there is no document type check; only the company
            // property and the feedback's own flags decide.
            ChargeSerienNrModes mode = ChargeSerienNrModes.Keine;

            var manPropDruckEtikettBeiLagerSerieFa = mandant.PropertyManager.GetValue(250200319).ToBoolean();
            if (!manPropDruckEtikettBeiLagerSerieFa) return mode;
            // An entry that requires both charges and serial numbers is labelled without either,
            // as Keine.
            if (rueckmeldung.IstChargenPflichtig && rueckmeldung.IstNachweisPflichtig) mode = ChargeSerienNrModes.Keine;
            else if (rueckmeldung.IstChargenPflichtig && rueckmeldung.Lagerplaetze.Count(p => p.ChargenCollection.Count > 0) > 0) mode = ChargeSerienNrModes.Charge;
            else if (rueckmeldung.IstNachweisPflichtig && rueckmeldung.Lagerplaetze.Count(p => p.SeriennummernEintraege.Count > 0) > 0) mode = ChargeSerienNrModes.Seriennummer;
            else mode = ChargeSerienNrModes.Keine;

            return mode;
        }

        /// <summary>
        /// Ermittelt den Modus für eingetragene Seriennummern/Chargen in vorgegebene Position unter Berücksichtigung der Mandantsparameter
        /// </summary>
        private ChargeSerienNrModes GetChargeSeriennummernModus(Mandant mandant, BelegPosition position, BelegStueckliste stueckliste)
        {
            // Same rules as the position overload, but the requirements and location entries come
            // from the bill-of-material component, while the parent document's Erfassungsart
            // selects the thresholds.
            ChargeSerienNrModes mode = ChargeSerienNrModes.Keine;

            if ((int)position.Parent.Erfassungsart == 4100)
            {
                var manPropDruckEtikettBeiLagerSerieFa = mandant.PropertyManager.GetValue(250200319).ToBoolean();
                if (!manPropDruckEtikettBeiLagerSerieFa) return mode;
                if (stueckliste.ChargenPflicht == 0 && stueckliste.SeriennummernPflicht == 0) mode = ChargeSerienNrModes.Keine;
                else if (stueckliste.ChargenPflicht >= 2 && stueckliste.Lagerplatz.Count(p => p.ChargenCollection.Count > 0) > 0) mode = ChargeSerienNrModes.Charge;
                else if (stueckliste.SeriennummernPflicht >= 2 && stueckliste.Lagerplatz.Count(p => p.SeriennummernEintraege.Count > 0) > 0) mode = ChargeSerienNrModes.Seriennummer;
                else mode = ChargeSerienNrModes.Keine;

            }
            else if ((int)position.Parent.Erfassungsart == 4000)
            {
                var manPropOhneNachfrageDrucken = mandant.PropertyManager.GetValue(250200320).ToBoolean();
                if (!manPropOhneNachfrageDrucken) return mode;
                if (stueckliste.ChargenPflicht == 0 && stueckliste.SeriennummernPflicht == 0) mode = ChargeSerienNrModes.Keine;
                else if (stueckliste.ChargenPflicht >= 1 && stueckliste.Lagerplatz.Count(p => p.ChargenCollection.Count > 0) > 0) mode = ChargeSerienNrModes.Charge;
                else if (stueckliste.SeriennummernPflicht >= 1 && stueckliste.Lagerplatz.Count(p => p.SeriennummernEintraege.Count > 0) > 0) mode = ChargeSerienNrModes.Seriennummer;
                else mode = ChargeSerienNrModes.Keine;
            }

            return mode;
        }

        /// <summary>
        /// Prints the queued labels once per distinct pair of report and printer, then marks that
        /// group as printed. Returns true only if every group printed. Returns false without
        /// printing when the queue is empty.
        /// </summary>
        public bool Print(int connId = 0, int druckjobId = 0, bool readArtikelstamm = false)
        {
            bool success = false;
            try
            {
                if (DruckEtiketten == null || DruckEtiketten.Count <= 0) return false;
                if (connId > 0 && druckjobId > 0)
                {
                    _connId = connId;
                    // Loads an existing job so that labels inserted earlier, possibly by another
                    // instance, can be printed.
                    _druckJob = DruckJobData.Get(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), druckjobId);
                }

                List<DruckArtikelItem> druckItemList = new List<DruckArtikelItem>();
                // Keeps the first queue entry of each report and printer pair. For example,
                // entries A/P1, A/P1, B/P1 and A/P2 give three report runs. The report itself
                // selects the matching rows through the parameters.
                foreach (DruckArtikelItem etikettItem in DruckEtiketten)
                {
                    if (!druckItemList.Any(p => p.BerichtName == etikettItem.BerichtName && p.DruckerName == etikettItem.DruckerName))
                        druckItemList.Add(etikettItem);
                }

                success = true;
                foreach (DruckArtikelItem druckItem in druckItemList)
                {
                    bool gedruckt = PrintDruckjob(druckItem.BerichtName, druckItem.DruckerName);
                    // A failed group does not stop the later groups, but it makes the overall
                    // result false.
                    success = success && gedruckt;
                    // Only groups that printed are flagged in the database, so failed groups stay
                    // unprinted for a later attempt.
                    if (gedruckt) EtikettenDruckData.SetDruckEtikettenIstGedruckt(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _connId, _druckJob.Id, _mandant.Id, druckItem.BerichtName, druckItem.DruckerName);
                }

                return success;

            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Runs the report once for the whole job, using report and printer of the first queued
        /// entry. It throws on an empty queue because it reads index 0.
        /// </summary>
        private bool PrintDruckjob()
        {
            try
            {
                NamedParameters namedParameters = new NamedParameters { new NamedParameter() { Name = "rpDruckjobId", DataType = DataTypeSimple.Int, Value = DruckJob.Id.ToString() }, new NamedParameter() { Name = "rpConnId", DataType = DataTypeSimple.Int, Value = ConnId.ToString() } };

                //DruckConfig
                var druckConfig = new DruckConfig { Preview = false, Quantity = 1, Report = DruckEtiketten[0].BerichtName, Printer = DruckEtiketten[0].DruckerName };

                PrintEngine printEngine = new PrintEngine();
                var success = printEngine.PrintReport(_mandant, druckConfig, namedParameters, "Abf");
                return success;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Runs the report once per queued entry, passing the entry's own job, sub id and
        /// connection id. The returned value is the result of the last PrintReport call, or false
        /// for an empty queue.
        /// </summary>
        private bool PrintDruckjobEinzel()
        {
            bool success = false;
            try
            {
                foreach (var item in DruckEtiketten)
                {
                    NamedParameters namedParameters = new NamedParameters { new NamedParameter() { Name = "rpDruckjobId", DataType = DataTypeSimple.Int, Value = item.DruckJobId.ToString() }, new NamedParameter() { Name = "rpDruckjobSubId", DataType = DataTypeSimple.Int, Value = item.ID.ToString() }, new NamedParameter() { Name = "rpConnId", DataType = DataTypeSimple.Int, Value = item.ConnID.ToString() } };

                    //DruckConfig
                    var druckConfig = new DruckConfig { Preview = false, Quantity = 1, Report = item.BerichtName, Printer = item.DruckerName };

                    PrintEngine printEngine = new PrintEngine();
                    success = printEngine.PrintReport(_mandant, druckConfig, namedParameters, "Abf");
                }
                return success;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }


        /// <summary>
        /// Runs one report for the job, narrowed to the given report and printer through named
        /// parameters. Preview is off and Quantity is 1, because each label already exists as a
        /// separate row.
        /// </summary>
        private bool PrintDruckjob(string report, string printer)
        {
            try
            {
                NamedParameters namedParameters = new NamedParameters { new NamedParameter() { Name = "rpDruckjobId", DataType = DataTypeSimple.Int, Value = DruckJob.Id.ToString() }, new NamedParameter() { Name = "rpConnId", DataType = DataTypeSimple.Int, Value = ConnId.ToString() }, new NamedParameter() { Name = "rpPrinter", DataType = DataTypeSimple.Int, Value = printer.ToString() }, new NamedParameter() { Name = "rpReport", DataType = DataTypeSimple.Int, Value = report.ToString() } };

                //DruckConfig
                var druckConfig = new DruckConfig { Preview = false, Quantity = 1, Report = report, Printer = printer };

                PrintEngine printEngine = new PrintEngine();
                var success = printEngine.PrintReport(_mandant, druckConfig, namedParameters, "Abf");
                return success;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Asks the correspondence service which texts the item's report needs translated and
        /// requests each one in the item's language. Returns true at once when the language equals
        /// "D", ignoring case, and returns true after requesting the texts; errors are logged and
        /// rethrown.
        /// </summary>
        private bool SetTranslation(Mandant mandant, DruckArtikelItem druckArtikelItem)
        {
            try
            {
                if (StringHelper.EqualsIgnCase(druckArtikelItem.Sprache, "D")) return true;
                var textToTranslateList = new List<string>();

                CorrespondenceClient cc = new CorrespondenceClient();
                ParameterBag pbag = new ParameterBag();
                // send to server
                pbag.StringValues["ApplicationId"] = ApplicationToken.Abf.Name;
                pbag.StringValues["ApplicationTitle"] = ApplicationEngine.ApplicationTitle;

                // The application id and title in the parameter bag identify the caller to the
                // server together with the company's application info.
                textToTranslateList = cc.GetCorrespondenceTextToTranslate(SharedFunctions.GetApplicationInfo(mandant, pbag), druckArtikelItem.BerichtName);
                if (textToTranslateList != null)
                {
                    foreach (var textToTranslate in textToTranslateList)
                    {
                        mandant.TranslationService.GetTranslation(druckArtikelItem.Sprache, textToTranslate, true);
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw ex;
            }
        }

        private string GetFaBelegBedarfsverursacherVKBeleg(Mandant mandant, FaBeleg beleg)
        {
            try
            {
                // A handle of 0 means no causing sales position, so the config lookup then runs
                // with an empty account.
                if (beleg.VerursacherHandle == 0) return string.Empty;
                TraceLog.LogVerbose($"EtikettenDruckManager.GetFaBelegBedarfsverursacherVKBeleg VerursacherHandle:{beleg.VerursacherHandle}");

                // Reads the document id of the sales position that caused the order. The
                // readuncommitted table hint lets the lookup read without waiting for locks held
                // by other transactions. The values are passed as query parameters, not built into
                // the SQL text.
                var sql = $"select top 1 BelID FROM KHKVKBelegePositionen with (readuncommitted) where Mandant = @Mandant and BelPosID = @belPosId";
                var belId = mandant.MainDevice.ExecuteScalar<int>(sql, new
                {
                    @Mandant = mandant.Id,
                    @belPosId = beleg.VerursacherHandle
                });
                TraceLog.LogVerbose($"EtikettenDruckManager.GetFaBelegBedarfsverursacherVKBeleg BelID:{belId}");

                // A document id of 0 is treated as no match and also yields an empty account.
                if (belId == 0) return string.Empty;

                VKBelegeItem vkbelItem = AbfBelegDataProvider.GetBelegVerkauf(mandant, belId);
                if (vkbelItem == null) return string.Empty;
                // The receiving account of that sales document becomes the account used to choose
                // label configs for the feedback.
                string a0Empfaenger = ConversionHelper.ToString(vkbelItem.A0EmpfaengerValue);
                TraceLog.LogVerbose("EtikettenDruckManager.GetFaBelegBedarfsverursacherVKBeleg A0EmpfaengerValue:" + a0Empfaenger);
                return a0Empfaenger;
            }
            catch (Exception ex)
            {
                TraceLog.LogError("ERROR EtikettenDruckManager.GetFaBelegBedarfsverursacherVKBeleg: " + ex.Message);
                throw ex;
            }
        }
        #endregion
    }
}
