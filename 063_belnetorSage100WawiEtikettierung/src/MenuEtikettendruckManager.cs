/*
 * Builds, reloads and recalculates the label-printing dialog model for one article or a range of
 * articles or article groups, then hands the chosen rows to EtikettenDruckManager to create print
 * jobs. The public methods fit a sequence: GetTemplate or GetItem creates the model,
 * ExecuteRefreshItem and ExecuteRecalcItem reload the variant, charge and serial-number lists and
 * their totals, GetItemEtikettendruckConfig fills the printer/report rows, Validate checks the
 * input, and ExecutePreparePrint creates the jobs. Every step changes the passed
 * MenuEtikettendruckItem in place, mostly its ConfigItems set, where KeyValue strings keep
 * duplicate rows out. The report/printer source, read once per instance, decides whether
 * configurations come per user or from the article master data.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Etikettierung.BusinessLogic;
using belnetor.Sage100.Wawi.Etikettierung.Data;
using belnetor.Sage100.Wawi.Etikettierung.Entities;
using belnetor.Sage100.Wawi.Etikettierung.RealTimeData.DataContainers;
using belnetor.Shared.Data;
using ArtikelItem = Renlarex.OfficeLine.Data.Entities.Main.ArtikelItem;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData
{
    /// <summary>
    /// One instance serves one Mandant, and its only state is the three readonly fields set in the
    /// constructor. The item passed to each method carries everything else between calls, so one
    /// manager can handle several dialog items one after another.
    /// </summary>
    public class MenuEtikettendruckManager
    {
        #region Private Members

        /// <summary>
        /// Used for every database access in the class: property lookups, the article entity
        /// access, the raw SQL reader, and the connection and transaction handed to
        /// EtikettConfigData, ChargeData and EtikettenDruckManager.
        /// </summary>
        private readonly Mandant _mandant;
        /// <summary>
        /// Only the catch block of GetItem adds to this collector. The other methods rethrow
        /// without recording anything here.
        /// </summary>
        private readonly ApplicationStateInfo _errors;
        /// <summary>
        /// Fixed for the lifetime of the instance. Benutzer makes GetTemplate load the user's own
        /// rows and ExecuteConfigUebernahme save per user. Artikelstamm sets the readArtikelstamm
        /// flag that GetItemConfigIntern passes to EtikettConfigData.Get.
        /// </summary>
        private readonly ReportPrinterDefinition _reportPrinterDefinition;

        #endregion

        #region Constructors

        public MenuEtikettendruckManager(Mandant mandant)
        {
            _mandant = mandant;
            _errors = new ApplicationStateInfo();
            // Read once here, so a change to this mandant property after construction is not seen
            // until a new manager is created.
            _reportPrinterDefinition = belnetor.Sage100.Wawi.Etikettierung.Helper.MandantPropertyHelper.GetReportPrinterDefinition(mandant);
        }

        #endregion

        #region Methods
        /// <summary>
        /// Builds a fresh dialog model from three mandant properties and fixed defaults: preview
        /// on, quantity 1, base-article mode, no charge/serial printing, standard EAN only. Only in
        /// Benutzer mode does it also add the user's saved printer/report rows. In any other mode
        /// ConfigItems stays as the container creates it. The result has no article range, so
        /// callers such as GetItem fill that in afterwards.
        /// </summary>
        public RealTimeData.DataContainers.MenuEtikettendruckItem GetTemplate(string username)
        {
            DataContainers.MenuEtikettendruckItem result = new DataContainers.MenuEtikettendruckItem()
            {
                KundeVkPreis = ConversionHelper.ToString(_mandant.PropertyManager.GetValue((long)MandantProperties.kundeVkPreisUebernehmen)),
                FreieChargeSerienNrEingabe = ConversionHelper.ToBoolean(_mandant.PropertyManager.GetValue((long)MandantProperties.freieChargeSeriennummerEingabe)),
                DruckSofort = ConversionHelper.ToBoolean(_mandant.PropertyManager.GetValue((long)MandantProperties.direktdruckEtikett)),

                Vorschau = true,
                Anzahl = 1,
                UserName = username,
                UebernahmeInAdresse = false,

                NurGrundartikel = true,
                ChargeSerienNrDrucken = false,
                NurStandardEAN = true
            };
            #region Version 1

            // Calls the short EtikettConfigData.Get overload with no article, variant or customer,
            // so only the user's general single-mode standard configurations come back.
            if (this._reportPrinterDefinition == ReportPrinterDefinition.Benutzer)
            {
                //Datenbankwerte
                List<EtikettConfig> list = EtikettConfigData.Get(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(),
                    _mandant.Id, username, EtikettModes.SingleModus, EtikettTypen.Standard).ToList();

                if (list == null)
                    list = new List<EtikettConfig>();

                //Additional DataItem
                if (list != null)
                {
                    // An empty result still yields one row with Id 0, so the grid always has a row
                    // where printer and report can be entered. GetItemConfigIntern follows the
                    // same rule for each article.
                    if (!list.Any())
                        // die ID = 0 steht für die Zeile im Grid zur Eingabe von 
                        list.Add(new EtikettConfig
                        {
                            Id = 0
                        });

                    foreach (EtikettConfig etikettConfigItem in list)
                    {
                        // Here KeyValue is just the Base64 of the Id, for example "3" for Id 3.
                        // That differs from the longer key GetItemConfigIntern builds, so its
                        // duplicate check does not match these template rows.
                        result.ConfigItems.Add(new RealTimeData.DataContainers.MenuEtikettendruckConfigItem()
                        {
                            Id = etikettConfigItem.Id,
                            Drucker = String.IsNullOrWhiteSpace(etikettConfigItem.Printer) ? String.Empty : etikettConfigItem.Printer,
                            Bericht = String.IsNullOrWhiteSpace(etikettConfigItem.Report) ? String.Empty : etikettConfigItem.Report,
                            Anzahl = 1,
                            
                            KeyValue = String.Format("{0}" , etikettConfigItem.Id).Base64Encode(),
                            UuidValue = Guid.NewGuid().ToString(),
                            VersionStamp = Renlarex.Core.Tools.ConversionHelper.ToDecimal(DateTime.Now).ToString().Base64Encode(),
                        });
                    }
                }
            }
            // The job identifiers start at 0 and are only set to real values by the PreparePrint
            // methods once EtikettenDruckManager has created a job. The item's KeyValue is the
            // Base64 of the user name, and VersionStamp is the Base64 of the current time as
            // converted by ConversionHelper.ToDecimal.
            result.ConnId = 0;
            result.DruckjobId = 0;
            result.Mandant = _mandant.Id;
            result.KeyValue = username.Base64Encode();
            result.UuidValue = Guid.NewGuid().ToString();
            result.VersionStamp = Renlarex.Core.Tools.ConversionHelper.ToDecimal(DateTime.Now).ToString().Base64Encode();
            #endregion

            return result;
        }

        /// <summary>
        /// Builds a model for exactly one article by setting both range ends to the same number,
        /// which the refresh, recalc and validation paths treat as the single-article case. The
        /// sub-lists are loaded according to the mode flags that follow from the variant id. Config
        /// rows are then added for an empty article number with quantity 1.
        /// </summary>
        public RealTimeData.DataContainers.MenuEtikettendruckItem GetItem(String artikelnummer, int auspraegungId, String username)
        {
            TraceLog.LogVerbose("BEGIN MenuEtikettendruckArtikelManager.GetItem");

            try
            {
                DataContainers.MenuEtikettendruckItem result = GetTemplate(username);
                result.ArtikelnummerVon = artikelnummer;
                result.ArtikelnummerBis = artikelnummer;
                result.AuspraegungId = auspraegungId;
                // A positive variant id switches the template's base-article defaults to variant
                // mode. With auspraegungId 0 the template flags stay as they are: base article on,
                // charge printing off.
                if (result.AuspraegungId > 0)
                {
                    result.NurGrundartikel = false;
                    result.ChargeSerienNrDrucken = false;
                }
                if (result.ChargeSerienNrDrucken && result.NurGrundartikel)
                    GetItemChargenSeriennummern(result);

                // Variant mode loads the article's variant rows, but only when the article has a
                // variant definition (see GetItemVarianten).
                if (!result.ChargeSerienNrDrucken && !result.NurGrundartikel)
                    GetItemVarianten(result);

                
                // The config rows created here carry an empty article number. GetItemConfigIntern
                // still asks EtikettConfigData.Get with the article-master flag, so Artikelstamm
                // mode can return different rows than Benutzer mode.
                bool readArtikelstamm = _reportPrinterDefinition == ReportPrinterDefinition.Artikelstamm;
                GetItemConfigIntern(result, String.Empty, 0, String.Empty, String.Empty, String.Empty, null, 1M, readArtikelstamm);
                return result;

            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                // The exception is logged and also kept in the instance's error collector before
                // it is rethrown to the caller.
                this._errors.AppendException(ex);

                throw ex;
            }
        }

        /// <summary>
        /// Recalculates the quantity fields from the user's selection without reading any list
        /// again. MengeAuswahl is the selected sum, Anzahl the label count, MengeGesamt a copy of
        /// Anzahl, and MengeDifferenz their gap. It only works on a single article, meaning both
        /// range ends are set and equal; in every other case the item comes back unchanged. The
        /// article master record is fetched first because the charge/serial branch needs its
        /// Chargenpflicht and Nachweispflicht values.
        /// </summary>
        public RealTimeData.DataContainers.MenuEtikettendruckItem ExecuteRecalcItem(RealTimeData.DataContainers.MenuEtikettendruckItem item)
        {
            TraceLog.LogVerbose("BEGIN MenuEtikettendruckArtikelManager.ExecuteRecalcItem");

            try
            {
                #region Artikelstamm
                ArtikelItem artikelItem = _mandant.MainDevice.Entities.Artikel.GetItem(item.ArtikelnummerVon , _mandant.Id);
                #endregion
                if (!(string.IsNullOrWhiteSpace(item.ArtikelnummerVon) || string.IsNullOrWhiteSpace(item.ArtikelnummerBis)))
                {
                    // Inside the single-article case the variant id range is collapsed first:
                    // equal Von/Bis ids become AuspraegungId, so a variant chosen through the
                    // range acts like one chosen directly.
                    if (item.ArtikelnummerVon == item.ArtikelnummerBis)
                        #region Continue:
                    {
                        //Grundartikel?
                        if (item.AuspraegungIdVon == item.AuspraegungIdBis)
                            item.AuspraegungId = item.AuspraegungIdVon;

                        //Varianten
                        if (item.AuspraegungId > 0 && !item.NurGrundartikel)
                        {
                            // If the chosen variant's row has quantity 0, it receives the dialog's
                            // Anzahl, so picking a variant with count 3 prefills that row with 3.
                            // Rows the user has already given a quantity are left alone.
                            if (item.ArtikelVariantenItems.Count > 0)
                                if (item.ArtikelVariantenItems.Any(p => p.AuspraegungId == item.AuspraegungId && p.Menge == 0))
                                    item.ArtikelVariantenItems.FirstOrDefault(p => p.AuspraegungId == item.AuspraegungId).Menge = item.Anzahl;
                        }

                        //Standard Mengenfeld
                        item.MengeAuswahl = 0;
                        // Variant mode only, meaning base article off and charges off. Anzahl
                        // becomes the sum of all variant quantities. For example, rows with 2 and
                        // 3 give MengeAuswahl 5 and Anzahl 5.
                        if (!(item.NurGrundartikel || item.ChargeSerienNrDrucken))
                        {
                            if (item.ArtikelVariantenItems.Count > 0)
                                item.ArtikelVariantenItems.ForEach(p => item.MengeAuswahl += p.Menge);

                            // The cast truncates any fraction of MengeAuswahl toward zero before
                            // it becomes the label count.
                            item.Anzahl = (int)(item.MengeAuswahl);
                        }

                        // Charge/serial mode only works on the base article. Which lists count
                        // depends on whether the user types charges and serials freely or picks
                        // them from stock.
                        if (item.NurGrundartikel && item.ChargeSerienNrDrucken)
                        {
                            //Charge/Seriennummern?
                            if (!item.FreieChargeSerienNrEingabe)
                            {
                                // Stock-picked lists count only at level 2 or higher of the
                                // article's charge or serial obligation. Each picked serial adds 1
                                // through Convert.ToInt32(true) and an unpicked one adds 0, so
                                // three ticked serials give 3.
                                if (artikelItem.ChargenpflichtValue >= 2)
                                    if (item.ArtikelChargenItems.Count > 0)
                                        item.ArtikelChargenItems.ForEach(p => item.MengeAuswahl += p.Menge);

                                if (artikelItem.NachweispflichtValue >= 2)
                                    if (item.ArtikelSeriennummernItems.Count > 0)
                                        item.ArtikelSeriennummernItems.ForEach(p => item.MengeAuswahl += Convert.ToInt32(p.Ausgewaehlt));
                            }
                            else
                            {
                                // Free input already counts at level 1. For each typed charge
                                // whose number exists in the database, an expiry date earlier than
                                // a hundred years ago, such as DateTime.MinValue, is treated as
                                // unset and replaced by the stored expiry date.
                                if (artikelItem.ChargenpflichtValue >= 1)
                                    if (item.ArtikelChargenItemsFreeInput.Count > 0)
                                    {
                                        item.ArtikelChargenItemsFreeInput.ForEach(c =>
                                        {
                                            item.MengeAuswahl += c.Menge;

                                            if (ChargeData.ChargeExists(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _mandant.Id, c.Artikelnummer, 0, c.Charge) == true)
                                                if (c.Verfallsdatum < DateTime.Now.AddYears(-100))
                                                    c.Verfallsdatum = ConversionHelper.ToDateTime(ChargeData.GetVerfallsdatum(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _mandant.Id, c.Artikelnummer, 0, c.Charge));
                                        });
                                    }

                                // Every free-input serial counts as one label and is marked as
                                // selected. That lets the later filters on Ausgewaehlt in the
                                // config, prepare and validation methods pick it up.
                                if (artikelItem.NachweispflichtValue >= 1)
                                    if (item.ArtikelSeriennummernItemsFreeInput.Count > 0)
                                    {
                                        item.ArtikelSeriennummernItemsFreeInput.ForEach(p =>
                                        {
                                            item.MengeAuswahl += 1;
                                            p.Ausgewaehlt = true;
                                        });
                                    }
                            }
                            // In charge mode the label count follows the selection, so two charges
                            // of 4 and 1 give Anzahl 5.
                            item.Anzahl = (int)(item.MengeAuswahl);
                        }

                        // In variant and charge modes Anzahl was just set from MengeAuswahl, so
                        // the difference is 0 apart from any truncated fraction. In base-article
                        // mode MengeAuswahl stays 0, so an Anzahl of 3 gives MengeGesamt 3 and
                        // MengeDifferenz 3.
                        item.MengeGesamt = item.Anzahl;
                        item.MengeDifferenz = item.MengeGesamt - item.MengeAuswahl;
                    }
                        #endregion
                }

                return item;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Discards every sub-list and every config row, then reloads from the database for the
        /// current flags. Use it after the article or the mode changes, because it also drops the
        /// user's charge, serial and variant choices and any typed free-input entries.
        /// </summary>
        public RealTimeData.DataContainers.MenuEtikettendruckItem ExecuteRefreshItem(RealTimeData.DataContainers.MenuEtikettendruckItem item)
        {
            TraceLog.LogVerbose("BEGIN MenuEtikettendruckArtikelManager.ExecuteRefreshItem");

            try
            {
                // The lists are replaced before the range checks, so an item without a single
                // article comes back with all lists empty rather than with data from an earlier
                // article.
                item.ArtikelChargenItems = new DataContainerSet<DataContainers.MenuEtikettendruckChargenSerienNrItem>();
                item.ArtikelSeriennummernItems = new DataContainerSet<DataContainers.MenuEtikettendruckChargenSerienNrItem>();
                item.ArtikelChargenItemsFreeInput = new DataContainerSet<DataContainers.MenuEtikettendruckChargenSerienNrItem>();
                item.ArtikelSeriennummernItemsFreeInput = new DataContainerSet<DataContainers.MenuEtikettendruckChargenSerienNrItem>();
                item.ArtikelVariantenItems = new DataContainerSet<DataContainers.MenuEtikettendruckVariantenItem>();
                item.ConfigItems = new DataContainerSet<DataContainers.MenuEtikettendruckConfigItem>();

                // A missing range end, or a range covering more than one article, returns after
                // the reset. Variant, charge and serial lists are only ever loaded for a single
                // article.
                if (string.IsNullOrWhiteSpace(item.ArtikelnummerVon) || string.IsNullOrWhiteSpace(item.ArtikelnummerBis))
                    return item;
                if (item.ArtikelnummerVon != item.ArtikelnummerBis)
                    return item;

                // Free-input mode loads no stock charges or serials; the free-input lists were
                // already emptied above and wait for the user's entries.
                if (!item.NurGrundartikel && !item.ChargeSerienNrDrucken)
                    GetItemVarianten(item);

                if (item.NurGrundartikel && item.ChargeSerienNrDrucken)
                    if (!item.FreieChargeSerienNrEingabe)
                        GetItemChargenSeriennummern(item);

                // As in GetItem, one set of config rows without an article number is rebuilt after
                // the lists are loaded.
                bool readArtikelstamm = _reportPrinterDefinition == ReportPrinterDefinition.Artikelstamm;
                GetItemConfigIntern(item, String.Empty, 0, String.Empty, String.Empty, String.Empty,null, 1M, readArtikelstamm);

                return item;

            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        #region GetItem Config Artikel, Artikelgruppe, Varianten Charge oder Seriennummer

        /// <summary>
        /// Rebuilds the printer/report rows for the current mode. It first adds rows without an
        /// article number. After that, group and article ranges in base-article mode, and the
        /// variant list in variant mode, each replace ConfigItems with one row per article or
        /// variant. Charge and serial mode instead edits the existing set. The item is returned so
        /// a caller can chain the call.
        /// </summary>
        public RealTimeData.DataContainers.MenuEtikettendruckItem GetItemEtikettendruckConfig(RealTimeData.DataContainers.MenuEtikettendruckItem item)
        {
            try
            {
                bool readArtikelstamm = _reportPrinterDefinition == ReportPrinterDefinition.Artikelstamm;
                GetItemConfigIntern(item, String.Empty , 0 , String.Empty , String.Empty , String.Empty, null , 1, readArtikelstamm);

                // Base article mode splits into charge/serial rows and range rows. Non-base mode
                // handles variants only, and only when variant rows exist.
                if (item.NurGrundartikel)
                {
                    if (item.ChargeSerienNrDrucken)
                    {
                        // Each step runs when either its stock list or its free-input list has
                        // entries. When both charges and serials exist, the serial step works on
                        // the set the charge step left behind.
                        if (item.ArtikelChargenItems.Count() > 0 || item.ArtikelChargenItemsFreeInput.Count() > 0)
                            GetItemConfigArtikelChargen(item);

                        if (item.ArtikelSeriennummernItems.Count() > 0 || item.ArtikelSeriennummernItemsFreeInput.Count() > 0)
                            GetItemConfigArtikelSeriennummern(item);
                    }
                    else
                    {
                        // Both range steps start by clearing ConfigItems. When group and article
                        // ranges are both set, the article-number rows replace the group rows, and
                        // either step drops the rows without article number added above.
                        if (!String.IsNullOrEmpty(item.ArtikelgruppeVon) && !String.IsNullOrEmpty(item.ArtikelgruppeBis))
                            GetItemConfigArtikelgruppen(item);

                        if (!String.IsNullOrEmpty(item.ArtikelnummerVon) && !String.IsNullOrEmpty(item.ArtikelnummerBis))
                            GetItemConfigArtikelnummern(item);
                    }
                }
                else
                {
                    if (item.ArtikelVariantenItems.Count() > 0)
                        GetItemConfigArtikelVarianten(item);
                }

                return item;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Lists every article between ArtikelnummerVon and ArtikelnummerBis for this mandant and
        /// adds config rows for each active one, with the dialog's Anzahl as the quantity behind
        /// the label count.
        /// </summary>
        private void GetItemConfigArtikelnummern(DataContainers.MenuEtikettendruckItem item)
        {
            bool readArtikelstamm = _reportPrinterDefinition == ReportPrinterDefinition.Artikelstamm;
            try
            {
                #region Artikelstamm
                // Clearing first means the rows without an article number from
                // GetItemEtikettendruckConfig, and any earlier article rows, are gone. Only
                // per-article rows remain.
                item.ConfigItems = new DataContainerSet<DataContainers.MenuEtikettendruckConfigItem>();
                QueryParameterList paramList = new QueryParameterList();
                paramList.AddClauseParameter(new ClauseParameter("Mandant", _mandant.Id, ClauseParameterComparisonType.Equal));
                paramList.AddClauseParameter(new ClauseParameter("Artikelnummer", item.ArtikelnummerVon, item.ArtikelnummerBis, ClauseParameterComparisonType.Between));
                ArtikelSet artikelSet = _mandant.MainDevice.Entities.Artikel.GetList(paramList);

                // Inactive articles are skipped here. PreparePrintArtikelConfigDummy, which
                // expands the same range at print time, has no such filter.
                foreach (ArtikelItem artikel in artikelSet.Where(p => p.Aktiv == true))
                    GetItemConfigIntern(item, artikel.Artikelnummer, 0, artikel.Matchcode, String.Empty, String.Empty, null, item.Anzahl, readArtikelstamm);
                #endregion
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Same as GetItemConfigArtikelnummern, but the article query selects by Artikelgruppe
        /// between ArtikelgruppeVon and ArtikelgruppeBis. The comparison rules of that range are
        /// left to the query layer.
        /// </summary>
        private void GetItemConfigArtikelgruppen(DataContainers.MenuEtikettendruckItem item)
        {
            bool readArtikelstamm = _reportPrinterDefinition == ReportPrinterDefinition.Artikelstamm;
            try
            {
                #region Artikelstamm

                // Clearing first removes the rows without an article number, so only the active
                // articles of the group range end up with rows.
                item.ConfigItems = new DataContainerSet<DataContainers.MenuEtikettendruckConfigItem>();
                QueryParameterList paramList = new QueryParameterList();
                paramList.AddClauseParameter(new ClauseParameter("Mandant", _mandant.Id, ClauseParameterComparisonType.Equal));
                paramList.AddClauseParameter(new ClauseParameter("Artikelgruppe", item.ArtikelgruppeVon, item.ArtikelgruppeBis, ClauseParameterComparisonType.Between));

                ArtikelSet artikelSet = _mandant.MainDevice.Entities.Artikel.GetList(paramList);

                foreach (ArtikelItem artikel in artikelSet.Where(p => p.Aktiv == true))
                    GetItemConfigIntern(item, artikel.Artikelnummer, 0, artikel.Matchcode, String.Empty, String.Empty,null, item.Anzahl, readArtikelstamm);
                #endregion
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Replaces ConfigItems with rows for each variant whose quantity is above zero. The
        /// variant quantity feeds the label count for its rows, so a variant with Menge 0 gets no
        /// row at all.
        /// </summary>
        private void GetItemConfigArtikelVarianten(DataContainers.MenuEtikettendruckItem item)
        {
            bool readArtikelstamm = _reportPrinterDefinition == ReportPrinterDefinition.Artikelstamm;

            try
            {
                item.ConfigItems = new DataContainerSet<DataContainers.MenuEtikettendruckConfigItem>();
                // The variant's AuspraegungText becomes part of the row, and its AuspraegungId
                // goes into the row key, so two variants of one article never collide.
                item.ArtikelVariantenItems.Where(p => p.Menge > 0).ForEach(p => GetItemConfigIntern(item, p.Artikelnummer, p.AuspraegungId, p.Matchcode, p.AuspraegungText, String.Empty,null , p.Menge, readArtikelstamm));
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Works on the existing ConfigItems instead of clearing them. It removes unusable rows,
        /// removes rows of charges that are no longer selected, and then adds rows for every
        /// selected charge, whether picked from stock or typed freely.
        /// </summary>
        private void GetItemConfigArtikelChargen(DataContainers.MenuEtikettendruckItem item)
        {
            bool readArtikelstamm = _reportPrinterDefinition == ReportPrinterDefinition.Artikelstamm;

            try
            {
                // Drops rows that have no charge/serial value unless their ChargeSeriennummerModus
                // is 1, which removes most of the article-less rows added earlier in
                // GetItemEtikettendruckConfig.
                item.ConfigItems.Remove(p => string.IsNullOrWhiteSpace(p.ChargeSeriennummer) && p.ChargeSeriennummerModus != 1);

                // A charge whose quantity went back to 0 or below loses its rows. The match is on
                // article number, variant id and charge text, so rows of other charges stay.
                item.ArtikelChargenItems.Where(p => p.Menge <= 0).ForEach(p => item.ConfigItems.Remove(r => (r.Artikelnummer == p.Artikelnummer && r.AuspraegungId == p.AuspraegungId && r.ChargeSeriennummer == p.Charge)));
                item.ArtikelChargenItemsFreeInput.Where(p => p.Menge <= 0).ForEach(p => item.ConfigItems.Remove(r => (r.Artikelnummer == p.Artikelnummer && r.AuspraegungId == p.AuspraegungId && r.ChargeSeriennummer == p.Charge)));

                // Every charge row takes the matchcode of ArtikelnummerVon, because charges are
                // only handled for a single article.
                string matchcode = _mandant.MainDevice.Entities.Artikel.GetItem(item.ArtikelnummerVon, _mandant.Id).Matchcode;

                // Each charge's quantity drives its rows' label count. Rows that already exist are
                // skipped by the key check in GetItemConfigIntern, so repeated calls do not
                // duplicate them.
                item.ArtikelChargenItems.Where(p => p.Menge > 0).ForEach(p => GetItemConfigIntern(item, p.Artikelnummer, p.AuspraegungId, matchcode, String.Empty, p.Charge, p.Verfallsdatum, p.Menge, readArtikelstamm));
                item.ArtikelChargenItemsFreeInput.Where(p => p.Menge > 0).ForEach(p => GetItemConfigIntern(item, p.Artikelnummer, p.AuspraegungId, matchcode, String.Empty, p.Charge, p.Verfallsdatum, p.Menge, readArtikelstamm));
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// The serial-number counterpart of GetItemConfigArtikelChargen. Selection is the
        /// Ausgewaehlt flag instead of a quantity, and each selected serial contributes a quantity
        /// of 1.
        /// </summary>
        private void GetItemConfigArtikelSeriennummern(DataContainers.MenuEtikettendruckItem item)
        {
             bool readArtikelstamm = _reportPrinterDefinition == ReportPrinterDefinition.Artikelstamm;
            try
            {
                // Keeps blank-serial rows only when their ChargeSeriennummerModus is 2. Unselected
                // serials lose their rows on the next two lines, matched on article, variant id
                // and serial text.
                item.ConfigItems.Remove(p => string.IsNullOrWhiteSpace(p.ChargeSeriennummer) && p.ChargeSeriennummerModus != 2);

                item.ArtikelSeriennummernItems.Where(p => p.Ausgewaehlt == false).ForEach(p => item.ConfigItems.Remove(r => (r.Artikelnummer == p.Artikelnummer && r.AuspraegungId == p.AuspraegungId && r.ChargeSeriennummer == p.Seriennummer)));
                item.ArtikelSeriennummernItemsFreeInput.Where(p => p.Ausgewaehlt == false).ForEach(p => item.ConfigItems.Remove(r => (r.Artikelnummer == p.Artikelnummer && r.AuspraegungId == p.AuspraegungId && r.ChargeSeriennummer == p.Seriennummer)));

                string matchcode = _mandant.MainDevice.Entities.Artikel.GetItem(item.ArtikelnummerVon, _mandant.Id).Matchcode;

                // Both stock-picked and free-input serials add rows with quantity 1 and no expiry
                // date, so each serial yields the label count its configuration gives for one
                // unit.
                item.ArtikelSeriennummernItems.Where(p => p.Ausgewaehlt == true).ForEach(p => GetItemConfigIntern(item, p.Artikelnummer, p.AuspraegungId, matchcode, String.Empty, p.Seriennummer, null, 1, readArtikelstamm));
                item.ArtikelSeriennummernItemsFreeInput.Where(p => p.Ausgewaehlt == true).ForEach(p => GetItemConfigIntern(item, p.Artikelnummer, p.AuspraegungId, matchcode, String.Empty, p.Seriennummer, null, 1, readArtikelstamm));
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        #endregion


        #region GetItem Config Subitems: Varianten, Charge und Seriennummer

        /// <summary>
        /// Central row builder. It asks EtikettConfigData.Get for the configurations of user,
        /// article, variant and customer in single/standard mode, with readArtikelstamm choosing
        /// between the master-data source and the user source. It then adds one row per
        /// configuration whose key is not in ConfigItems yet. When no configuration exists, it adds
        /// one row with Id 0 so the article still gets an input row.
        /// </summary>
        private void GetItemConfigIntern(DataContainers.MenuEtikettendruckItem item, string artikelnummer, int auspraegungId, string matchcode, string auspraegungText, string chargeseriennummer , DateTime?verfallsdatum , decimal menge, bool readArtikelstamm)
        {

            try
            {

                List<EtikettConfig> list = EtikettConfigData.Get(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(),
                    _mandant.Id, item.UserName, EtikettModes.SingleModus, EtikettTypen.Standard, readArtikelstamm, artikelnummer, auspraegungId, item.Kunde).ToList();

                if (list == null)
                    list = new List<EtikettConfig>();

                if (list != null)
                {
                    if (!list.Any())
                        // die ID = 0 steht für die Zeile im Grid zur Eingabe von 
                        list.Add(new EtikettConfig
                        {
                            Id = 0
                        });

                    foreach (EtikettConfig etikettConfigItem in list)
                    {
                        // The key is the Base64 of Id, article number, variant id and
                        // charge/serial joined without separators. For example, Id 5, article
                        // "A100", variant 0 and no charge give the Base64 of "5A1000". A row whose
                        // key already exists is not added again.
                        if (!item.ConfigItems.Any(p => p.KeyValue == string.Format("{0}{1}{2}{3}", etikettConfigItem.Id, artikelnummer, auspraegungId, chargeseriennummer).Base64Encode() ))
                             item.ConfigItems.Add(new DataContainers.MenuEtikettendruckConfigItem()
                            {
                                Id = etikettConfigItem.Id,
                                Artikelnummer = artikelnummer,
                                AuspraegungId = auspraegungId,
                                Matchcode = matchcode,
                                AuspraegungText = auspraegungText,
                                ChargeSeriennummer = chargeseriennummer,
                                Verfallsdatum = verfallsdatum.GetValueOrDefault(),
                                Drucker = String.IsNullOrWhiteSpace(etikettConfigItem.Printer) ? string.Empty : etikettConfigItem.Printer,
                                Bericht = String.IsNullOrWhiteSpace(etikettConfigItem.Report) ? string.Empty : etikettConfigItem.Report,
                                Faktor = ConversionHelper.ToDecimal(etikettConfigItem.Faktor),
                                Standardanzahl = ConversionHelper.ToInt32(etikettConfigItem.Standardanzahl),
                                Anzahl = EtikettConfigData.GetEtikettenAnzahl(etikettConfigItem, EtikettModes.SingleModus, menge, false),
                                KeyValue = string.Format("{0}{1}{2}{3}" ,etikettConfigItem.Id , artikelnummer, auspraegungId, chargeseriennummer).Base64Encode(),
                                UuidValue = Guid.NewGuid().ToString(),
                                VersionStamp = Renlarex.Core.Tools.ConversionHelper.ToDecimal(DateTime.Now).ToString().Base64Encode(),
                            });
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Reduces ConfigItems to one row per distinct report and printer pair, keeping the first
        /// row found for each pair, then renumbers the kept rows. The new set replaces the old one,
        /// so per-article rows sharing the same report and printer collapse into the single row
        /// that came first.
        /// </summary>
        public void GetItemConfigGrouped(DataContainers.MenuEtikettendruckItem item)
        {
            try 
	        {	        
                DataContainerSet<DataContainers.MenuEtikettendruckConfigItem> resultColl = new DataContainerSet<DataContainers.MenuEtikettendruckConfigItem>();
                
                foreach (var itemConfig in item.ConfigItems)
                {
                    // The match is exact and case-sensitive on both strings, so printer names
                    // differing only in case are kept as separate rows.
                    if (resultColl.Any(p => p.Bericht == itemConfig.Bericht && p.Drucker == itemConfig.Drucker))
                        continue;

                    resultColl.Add(itemConfig);
                }

                item.ConfigItems = resultColl;
                // index++ hands out the old value, so the kept rows get Ids -1, 0, 1 and so on:
                // three rows become -1, 0 and 1.
                int index = -1;
                item.ConfigItems.ForEach(p => p.Id = index++);
            }
	        catch (Exception ex)
	        {		
		        throw ex;
	        }
         
        }

        /// <summary>
        /// Loads variant rows only when the article master record of ArtikelnummerVon has a
        /// non-blank VarianteValue. Otherwise ArtikelVariantenItems keeps whatever it held before,
        /// which is an empty set after ExecuteRefreshItem.
        /// </summary>
        private void GetItemVarianten(DataContainers.MenuEtikettendruckItem item)
        {
            try
            {
                ArtikelItem subItem = _mandant.MainDevice.Entities.Artikel.GetItem(item.ArtikelnummerVon, _mandant.Id);

                if (!string.IsNullOrWhiteSpace(subItem.VarianteValue))
                    LoadSubItemVarianten(item);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Loads stock charges and stock serials for ArtikelnummerVon in picked mode only, so free
        /// input never reads stock. Level 2 or higher of Chargenpflicht or Nachweispflicht is
        /// needed, and both lists load when both levels qualify.
        /// </summary>
        private void GetItemChargenSeriennummern(DataContainers.MenuEtikettendruckItem item)
        {
            try
            {
                ArtikelItem subItem = _mandant.MainDevice.Entities.Artikel.GetItem(item.ArtikelnummerVon, _mandant.Id);

                if (!item.FreieChargeSerienNrEingabe)
                {
                    if (subItem.ChargenpflichtValue >= 2)
                        LoadSubItemChargen(item);
                    if (subItem.NachweispflichtValue >= 2)
                        LoadSubItemSeriennummern(item);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        #endregion

        #region LoadSubItems -VARIANTEN ,ARTIKELCHARGEN, ARTIKELSERIENNR, STANDARD
        /// <summary>
        /// Reads all variants of ArtikelnummerVon with SQL and replaces ArtikelVariantenItems with
        /// one row per variant. Each row starts without a quantity, and its texts and sort keys
        /// come from the display-text and characteristic tables.
        /// </summary>
        private void LoadSubItemVarianten(DataContainers.MenuEtikettendruckItem item)
        {
            TraceLog.LogVerbose("BEGIN MenuEtikettendruckArtikelManager.LoadSubItemVarianten");

            try
            {
                DataContainers.MenuEtikettendruckVariantenItem subItem = new RealTimeData.DataContainers.MenuEtikettendruckVariantenItem();
                // The two LEFT JOINs keep variants without a characteristic or display text.
                // ISNULL turns such missing texts into 'Grundartikel' and missing sort keys into
                // 0. The row timestamp is cast to money for the version stamp.
                // WITH(READUNCOMMITTED) is the SQL Server hint that reads without waiting for
                // locks held by other transactions.
                string sqlCommand = "SELECT ELBELORArtikel.Mandant, ELBELORArtikel.Artikelnummer, ELBELORArtikelVarianten.AuspraegungID, ELBELORArtikel.Matchcode, ELBELORArtikel.Bezeichnung1, ELBELORArtikel.Bezeichnung2, " +
                                    "ISNULL(ELBELORVariantenAnzeigeTexte.AuspraegungText, 'Grundartikel') AS AuspraegungText, ISNULL(ELBELORVariantenAnzeigeTexte.Auspraegung1Text, 'Grundartikel') AS Auspraegung1Text, ISNULL(ELBELORVariantenAnzeigeTexte.Auspraegung2Text, 'Grundartikel') AS Auspraegung2Text, " +
                                    "ISNULL(ELBELORVariantenAuspraegungen.Sortierung1, 0) AS Sortierung1, ISNULL(ELBELORVariantenAuspraegungen.Sortierung2, 0) AS Sortierung2 " +
                                    ", CAST(ELBELORArtikel.Timestamp AS Money) AS Versionstamp " +
                                    "FROM ELBELORArtikel WITH(READUNCOMMITTED) " +
                                    "INNER JOIN ELBELORArtikelVarianten WITH(READUNCOMMITTED) " +
                                    "ON ELBELORArtikelVarianten.Mandant = ELBELORArtikel.Mandant " +
                                    " AND ELBELORArtikelVarianten.Artikelnummer = ELBELORArtikel.Artikelnummer " +
                                    "LEFT JOIN ELBELORVariantenAuspraegungen WITH(READUNCOMMITTED) " +
                                    "ON ELBELORVariantenAuspraegungen.Mandant = ELBELORArtikelVarianten.Mandant " +
                                    " AND ELBELORVariantenAuspraegungen.AuspraegungID = ELBELORArtikelVarianten.AuspraegungID " +
                                    "LEFT JOIN ELBELORVariantenAnzeigeTexte WITH(READUNCOMMITTED) " +
                                    "ON ELBELORVariantenAnzeigeTexte.Mandant = ELBELORArtikelVarianten.Mandant " +
                                    " AND ELBELORVariantenAnzeigeTexte.AuspraegungID = ELBELORArtikelVarianten.AuspraegungID";

                // The mandant id goes in as a number, and the article number is passed through
                // SqlStrings.ToSqlString before it is appended. Rows come out sorted by the two
                // characteristic sort keys.
                sqlCommand += String.Format(@" WHERE ELBELORArtikel.Mandant = {0} ", _mandant.Id);
                sqlCommand += @" AND ELBELORArtikel.Artikelnummer = " + SqlStrings.ToSqlString(item.ArtikelnummerVon);
                sqlCommand += @" ORDER BY ELBELORVariantenAuspraegungen.Sortierung1, ELBELORVariantenAuspraegungen.Sortierung2";

                // The list is only replaced once the reader is open. A failing query therefore
                // leaves the previous variant rows in place, and the exception is logged and
                // rethrown.
                using (IGenericReader reader = _mandant.MainDevice.GenericConnection.ExecuteReader(sqlCommand))
                {
                    item.ArtikelVariantenItems = new DataContainerSet<DataContainers.MenuEtikettendruckVariantenItem>();
                    while (reader.Read())
                    {
                        subItem = new DataContainers.MenuEtikettendruckVariantenItem
                        {
                            Mandant = _mandant.Id,
                            Artikelnummer = reader.GetString("Artikelnummer"),
                            AuspraegungId = reader.GetInt32("AuspraegungId"),
                            Matchcode = ConversionHelper.ToString(reader.GetString("Matchcode")),
                            Bezeichnung1 = ConversionHelper.ToString(reader.GetString("Bezeichnung1")),
                            Bezeichnung2 = ConversionHelper.ToString(reader.GetString("Bezeichnung2")),
                            AuspraegungText = ConversionHelper.ToString(reader.GetString("AuspraegungText")),
                            Auspraegung1Text = ConversionHelper.ToString(reader.GetString("Auspraegung1Text")),
                            Auspraegung2Text = ConversionHelper.ToString(reader.GetString("Auspraegung2Text")),
                            Sortierung1 = ConversionHelper.ToInt32(reader.GetInt32("Sortierung1")),
                            Sortierung2 = ConversionHelper.ToInt32(reader.GetInt32("Sortierung2"))
                        };
                        // The key is the Base64 of "article::variant id", for example "A100::7",
                        // which is unique per variant of one article.
                        subItem.KeyValue = string.Format("{0}::{1}" , subItem.Artikelnummer  , subItem.AuspraegungId).Base64Encode();
                        subItem.UuidValue = Guid.NewGuid().ToString();
                        subItem.VersionStamp = reader.GetDecimal("Versionstamp").ToString().Base64Encode();

                        item.ArtikelVariantenItems.Add(subItem);
                    }
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Reads the charges of ArtikelnummerVon together with their summed stock, then replaces
        /// ArtikelChargenItems. Every charge starts with Menge 0, so nothing is selected until the
        /// user enters a quantity, and the mode is 1 for charges.
        /// </summary>
        internal void LoadSubItemChargen(DataContainers.MenuEtikettendruckItem item)
        {
            TraceLog.LogVerbose("BEGIN MenuEtikettendruckArtikelManager.LoadSubItemChargen");

            try
            {
                DataContainers.MenuEtikettendruckChargenSerienNrItem subItem = new RealTimeData.DataContainers.MenuEtikettendruckChargenSerienNrItem();

                // Stock is summed over all storage-place records of the article that hold the
                // charge. A charge without any stock record drops out through the INNER JOINs.
                // Grouping is by charge and expiry date, so one charge with two different expiry
                // dates would appear twice. The query does not filter by variant.
                string sqlCommand = @"SELECT ELBELORChargen.Charge, ELBELORChargen.Verfallsdatum, SUM(ELBELORLagerplatzbestaendeChargen.Menge) AS Bestand, CAST(MIN(ELBELORChargen.Timestamp) AS Money) AS Versionstamp " +
                                     " FROM ELBELORChargen WITH(READUNCOMMITTED) " +
                                     " INNER JOIN ELBELORLagerplatzbestaende WITH(READUNCOMMITTED) " +
                                     " ON ELBELORLagerplatzbestaende.Mandant = ELBELORChargen.Mandant " +
                                     " AND ELBELORLagerplatzbestaende.Artikelnummer = ELBELORChargen.Artikel " +
                                     " INNER JOIN ELBELORLagerplatzbestaendeChargen WITH(READUNCOMMITTED) " +
                                     " ON ELBELORLagerplatzbestaendeChargen.Mandant = ELBELORLagerplatzbestaende.Mandant " +
                                     " AND ELBELORLagerplatzbestaendeChargen.BestandsID = ELBELORLagerplatzbestaende.BestandsID " +
                                     " AND ELBELORLagerplatzbestaendeChargen.Charge = ELBELORChargen.Charge";

                sqlCommand += String.Format(@" WHERE ELBELORChargen.Mandant = {0}", _mandant.Id);
                sqlCommand += @" AND ELBELORChargen.Artikel = " + SqlStrings.ToSqlString(item.ArtikelnummerVon);
                sqlCommand += @" GROUP BY ELBELORChargen.Charge, ELBELORChargen.Verfallsdatum ORDER BY ELBELORChargen.Charge ASC";

                using (IGenericReader reader = _mandant.MainDevice.GenericConnection.ExecuteReader(sqlCommand))
                {
                    // As with variants, the old list is only replaced once the reader is open. The
                    // summed stock is converted to int by ConversionHelper before it is stored.
                    item.ArtikelChargenItems = new DataContainerSet<DataContainers.MenuEtikettendruckChargenSerienNrItem>();
                    while (reader.Read())
                    {
                        subItem = new DataContainers.MenuEtikettendruckChargenSerienNrItem
                        {
                            Mandant = _mandant.Id,
                            Artikelnummer = item.ArtikelnummerVon,
                            Charge = reader.GetString("Charge"),
                            Verfallsdatum = reader.GetDateTime("Verfallsdatum"),
                            Bestand = ConversionHelper.ToInt32(reader.GetDecimal("Bestand")),
                            Menge = 0,
                            ChargeSerienNrModus = 1 //Modus: Charge
                        };

                        // The key is the Base64 of "article::charge", for example "A100::L42".
                        // KeyValue does not use the expiry date.
                        subItem.KeyValue = string.Format("{0}::{1}", subItem.Artikelnummer, subItem.Charge).Base64Encode();
                        subItem.UuidValue = Guid.NewGuid().ToString();
                        subItem.VersionStamp = reader.GetDecimal("Versionstamp").ToString().Base64Encode();

                        item.ArtikelChargenItems.Add(subItem);
                    }
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Reads the serial numbers in stock for ArtikelnummerVon and variant AuspraegungIdVon,
        /// sorted ascending, and replaces ArtikelSeriennummernItems. Each serial starts unselected,
        /// with mode 2 for serial numbers.
        /// </summary>
        internal void LoadSubItemSeriennummern(DataContainers.MenuEtikettendruckItem item)
        {
            TraceLog.LogVerbose("BEGIN MenuEtikettendruckArtikelManager.LoadSubItemSeriennummern");

            try
            {
                DataContainers.MenuEtikettendruckChargenSerienNrItem subItem = new RealTimeData.DataContainers.MenuEtikettendruckChargenSerienNrItem();

                string sqlCommand = @"SELECT ELBELORLagerplatzbestaendeSerienNr.Seriennummer " +
                                      ", CAST(ELBELORLagerplatzbestaendeSerienNr.Timestamp AS Money) AS Versionstamp " +
                                     " FROM ELBELORLagerplatzbestaende WITH(READUNCOMMITTED) " +
                                     " INNER JOIN ELBELORLagerplatzbestaendeSerienNr WITH(READUNCOMMITTED) " +
                                     " ON ELBELORLagerplatzbestaendeSerienNr.Mandant = ELBELORLagerplatzbestaende.Mandant " +
                                     " AND ELBELORLagerplatzbestaendeSerienNr.BestandsID = ELBELORLagerplatzbestaende.BestandsID";

                sqlCommand += String.Format(@" WHERE ELBELORLagerplatzbestaende.Mandant = {0}", _mandant.Id);
               
                sqlCommand += @" AND ELBELORLagerplatzbestaende.Artikelnummer = " + SqlStrings.ToSqlString(item.ArtikelnummerVon);
                // The variant filter uses AuspraegungIdVon, not AuspraegungId, so for a base
                // article that value has to be 0 for the base article's stock to match.
                sqlCommand += String.Format(" AND ELBELORLagerplatzbestaende.AuspraegungId = {0}", item.AuspraegungIdVon);
                sqlCommand += @" ORDER BY ELBELORLagerplatzbestaendeSerienNr.Seriennummer ASC";

                using (IGenericReader reader = _mandant.MainDevice.GenericConnection.ExecuteReader(sqlCommand))
                {
                    // Serial rows get the variant id they were queried with. Their key is the
                    // Base64 of "article::serial", for example "A100::SN001".
                    item.ArtikelSeriennummernItems = new DataContainerSet<DataContainers.MenuEtikettendruckChargenSerienNrItem>();
                    while (reader.Read())
                    {
                        subItem = new DataContainers.MenuEtikettendruckChargenSerienNrItem
                        {
                            Mandant = _mandant.Id,
                            Artikelnummer = item.ArtikelnummerVon,
                            AuspraegungId = item.AuspraegungIdVon,
                            Seriennummer = reader.GetString("Seriennummer"),
                            Ausgewaehlt = false,
                            ChargeSerienNrModus = 2 //Modus: Nummer
                        };

                        subItem.KeyValue = string.Format("{0}::{1}", subItem.Artikelnummer, subItem.Seriennummer).Base64Encode();
                        subItem.UuidValue = Guid.NewGuid().ToString();
                        subItem.VersionStamp = ConversionHelper.ToString(reader.GetDecimal("Versionstamp")).Base64Encode();


                        item.ArtikelSeriennummernItems.Add(subItem);
                    }
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }



        #endregion

        #region VALIDATIONS


        public bool ValidateBerichtDrucker(DataContainers.MenuEtikettendruckItem item)
        {
            try
            {
                return true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Returns false when the ranges or the selection cannot be printed, and true otherwise.
        /// Group range checks come first and can end validation early. Article range checks follow,
        /// with detailed checks only for a single article. A range with a blank end is not checked
        /// at all. Comparisons use string.Compare on upper-cased text, so "a10" and "A10" count as
        /// equal.
        /// </summary>
        public bool Validate(DataContainers.MenuEtikettendruckItem item)
        {
            try
            {
                #region Artikelgruppen: Von / Bis

                // A reversed group range fails. A range of several groups fails in charge/serial
                // mode. An equal Von/Bis group returns true at once, so the article range is then
                // never checked.
                if (!string.IsNullOrWhiteSpace(item.ArtikelgruppeVon) && !string.IsNullOrWhiteSpace(item.ArtikelgruppeBis))
                {
                    if (string.Compare(item.ArtikelgruppeVon.ToUpper(), item.ArtikelgruppeBis.ToUpper()) > 0)
                        return false;

                    if (string.Compare(item.ArtikelgruppeVon.ToUpper(), item.ArtikelgruppeBis.ToUpper()) < 0)
                    {
                        if (item.ChargeSerienNrDrucken)
                            return false;
                    }
                    else
                        if (string.Compare(item.ArtikelgruppeVon.ToUpper(), item.ArtikelgruppeBis.ToUpper()) == 0)
                            return true;
                }
                #endregion

                #region Artikelnummern / Artikel: Von / Bis

                // A reversed article range fails. A range of several articles is only valid in
                // plain base-article mode, because charge, serial and variant printing all need
                // exactly one article.
                if (!string.IsNullOrWhiteSpace(item.ArtikelnummerVon) && !string.IsNullOrWhiteSpace(item.ArtikelnummerBis))
                {
                    if (string.Compare(item.ArtikelnummerVon.ToUpper(), item.ArtikelnummerBis.ToUpper()) > 0)
                        return false;

                    if (string.Compare(item.ArtikelnummerVon.ToUpper(), item.ArtikelnummerBis.ToUpper()) < 0)
                    {
                        if (item.ChargeSerienNrDrucken)
                            return false;

                        if (!item.NurGrundartikel)
                            return false;
                    }
                    else
                        if (string.Compare(item.ArtikelnummerVon.ToUpper(), item.ArtikelnummerBis.ToUpper()) == 0)
                        {
                            #region Unique Artikelnummer
                            int anzahlSubItems = 0;
                            // The article master record supplies the charge and serial obligation
                            // levels. Free input checks from level 1 on and stock picking from
                            // level 2 on, matching ExecuteRecalcItem and
                            // FillChargenSeriennummernCollection.
                            ArtikelItem subItem = _mandant.MainDevice.Entities.Artikel.GetItem(item.ArtikelnummerVon, _mandant.Id);

                            if (item.ChargeSerienNrDrucken && item.NurGrundartikel)
                            {
                                // When the article needs charges, only the charge list is checked
                                // and its result is returned. Serials are checked only for
                                // articles below the charge threshold. An article below both
                                // thresholds falls through to the final true.
                                if (item.FreieChargeSerienNrEingabe)
                                {
                                    if (subItem.ChargenpflichtValue >= 1)
                                        return ValidateChargenItems(item.ArtikelChargenItemsFreeInput, item.Anzahl);
                                    if (subItem.NachweispflichtValue >= 1)
                                        return ValidateSerienNrItems(item.ArtikelSeriennummernItemsFreeInput, item.Anzahl);
                                }
                                else
                                {
                                    if (subItem.ChargenpflichtValue >= 2)
                                        return ValidateChargenItems(item.ArtikelChargenItems, item.Anzahl);
                                    if (subItem.NachweispflichtValue >= 2)
                                        return ValidateSerienNrItems(item.ArtikelSeriennummernItems, item.Anzahl);
                                }
                            }
                            else if (!item.ChargeSerienNrDrucken && !item.NurGrundartikel)
                            {
                                // Variant mode needs at least one variant row, and the variant
                                // quantities must add up to Anzahl. For example, Anzahl 5 with
                                // variant quantities 2 and 3 passes, while Anzahl 4 with the same
                                // rows fails.
                                if (item.ArtikelVariantenItems.Count <= 0)
                                    return false; //Es muss mindestens 1 Variante vorliegen vlg. StruktFilter

                                item.ArtikelVariantenItems.ForEach(p => anzahlSubItems += p.Menge);
                                if (item.Anzahl != anzahlSubItems)
                                    return false;
                            }
                            else if (!item.ChargeSerienNrDrucken && item.NurGrundartikel)
                            {
                                // Plain base-article mode for one article always passes. Charge
                                // printing without base-article mode reaches the final else and
                                // fails.
                                return true;
                            }
                            else
                                return false;
                            #endregion
                        }
                }

                #endregion

                return true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }


        /// <summary>
        /// Checks a charge list against the label count: at least one row, and the quantities must
        /// add up to Anzahl. For example, Anzahl 5 with charges of 2 and 3 is true, and 2 and 2 is
        /// false.
        /// </summary>
        private bool ValidateChargenItems(DataContainerSet dataContainerSet, int Anzahl)
        {
            // The untyped parameter is cast to the charge/serial container set. Any other set type
            // throws InvalidCastException, which the caller Validate passes on.
            DataContainerSet<DataContainers.MenuEtikettendruckChargenSerienNrItem> chk = (DataContainerSet<DataContainers.MenuEtikettendruckChargenSerienNrItem>)dataContainerSet;

            int anzahlSubItems = 0;

            // Rows count even with quantity 0, so one charge row of 0 against Anzahl 0 passes both
            // checks.
            if (chk.Count <= 0)
                return false; //Es muss mindestens 1 Charge vorliegen

            chk.ForEach(p => anzahlSubItems += p.Menge);
            if (Anzahl != anzahlSubItems)
                return false;

            return true;

        }

        /// <summary>
        /// Checks a serial list: at least one serial must be selected, and the number of selected
        /// serials must equal Anzahl. For example, three ticked serials match Anzahl 3 but fail
        /// against Anzahl 2.
        /// </summary>
        private bool ValidateSerienNrItems(DataContainerSet dataContainerSet, int Anzahl)
        {
            DataContainerSet<DataContainers.MenuEtikettendruckChargenSerienNrItem> chk = (DataContainerSet<DataContainers.MenuEtikettendruckChargenSerienNrItem>)dataContainerSet;

            int anzahlSubItems = 0;

            anzahlSubItems = chk.Where(p => p.Ausgewaehlt == true).Count();
            if (anzahlSubItems <= 0)
                return false; //Es muss mindestens 1 Seriennr vorliegen

            if (Anzahl != anzahlSubItems)
                return false;

            return true;
        }
        #endregion

        #region PreparePrint

        /// <summary>
        /// Turns the validated item into print jobs, choosing among PreparePrintArtikel,
        /// PreparePrintChargenSeriennummern and PreparePrintArtikelvarianten by ranges and mode
        /// flags. It always ends with ExecuteConfigUebernahme. Each prepare method writes
        /// DruckjobId and ConnId on the item and on each matched config row when
        /// EtikettenDruckManager produced a job.
        /// </summary>
        public void ExecutePreparePrint(DataContainers.MenuEtikettendruckItem item)
        {
            // With both ranges set, this block alone prepares the article labels for base article
            // mode.
            if (!string.IsNullOrWhiteSpace(item.ArtikelgruppeVon) && !string.IsNullOrWhiteSpace(item.ArtikelgruppeBis) && !string.IsNullOrWhiteSpace(item.ArtikelnummerVon) && !string.IsNullOrWhiteSpace(item.ArtikelnummerBis))
                #region [V01] Datenbankwerte Artikelstamm
                PreparePrintArtikel(item);
                #endregion

            else if (!string.IsNullOrWhiteSpace(item.ArtikelgruppeVon) && !string.IsNullOrWhiteSpace(item.ArtikelgruppeBis))
            {
                #region [V02.01] Datenbankwerte Artikelstamm
                // A group range without an article range also goes through PreparePrintArtikel.
                // Its dummy expansion queries ArtikelnummerVon to ArtikelnummerBis, so a dummy row
                // is expanded by the article number range, not by the group range.
                PreparePrintArtikel(item);

                #endregion

            }

            if (!string.IsNullOrWhiteSpace(item.ArtikelnummerVon) && !string.IsNullOrWhiteSpace(item.ArtikelnummerBis))
            {
                // Order matters: each branch reads the two flags, and the base article branch also
                // the group range, so at most one of the four modes below runs for an article range.
                if (item.ChargeSerienNrDrucken && item.NurGrundartikel)
                    #region [V03.01] Datenbankwerte Charge/Seriennr.
                    PreparePrintChargenSeriennummern(item);
                #endregion

                // Charge printing outside base-article mode creates no job. DruckjobId is set to 0
                // so the caller sees that nothing was prepared.
                if (item.ChargeSerienNrDrucken && !item.NurGrundartikel)
                    #region Es muss gefragt werden: Welche Charge KANN gewählt werden? (es gibt nur eine ...)
                    // Grundartikel gewünscht? Es muss nach der gewünschen Variante gefragt werden! Charge/Seriennummernauswahl!
                    item.DruckjobId = 0;
                #endregion

                if (!item.ChargeSerienNrDrucken && !item.NurGrundartikel)
                    #region [V04.01] Datenbankwerte Varianten aus dem Stamm
                    PreparePrintArtikelvarianten(item);
                #endregion

                if (!item.ChargeSerienNrDrucken && item.NurGrundartikel && (string.IsNullOrWhiteSpace(item.ArtikelgruppeVon) || string.IsNullOrWhiteSpace(item.ArtikelgruppeBis)))
                    #region [V05.01] Berechnete Standardwerte aus dem Stamm und aus der Druckkonfigurationstabelle
                    PreparePrintArtikel(item);
                #endregion

            }

            // Runs after any of the branches, including when none of them created a job, so chosen
            // report/printer defaults are saved whether or not printing was prepared.
            ExecuteConfigUebernahme(item);
        }


        /// <summary>
        /// Übernahme der Reporteinstellungen in die Konfiguration
        /// </summary>
        /// <param name="item"></param>
        private void ExecuteConfigUebernahme(DataContainers.MenuEtikettendruckItem item)
        {
            try
            {
                // Saving happens only when the dialog asks for it through
                // UebernahmeReportPrinterDef.
                if (!item.UebernahmeReportPrinterDef)
                    return;

                if (this._reportPrinterDefinition == ReportPrinterDefinition.Benutzer)
                {
                    // User mode saves only the first row's printer and report, and saves nothing
                    // when ConfigItems is empty.
                    MenuEtikettendruckConfigItem firstConfigItem = item.ConfigItems.FirstOrDefault();
                    if (firstConfigItem == null)
                        return;
                    var etikettConfigItem = new EtikettConfig
                    {
                        Report = firstConfigItem.Bericht,
                        Printer = firstConfigItem.Drucker
                    };

                    EtikettConfigData.Save(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(),
                     _mandant.Id, item.UserName, etikettConfigItem, EtikettModes.SingleModus);
                }
                else
                {
                    // Artikelstamm mode saves every row by its Id through the mandant-level Save
                    // overload, with no user name. Rows expanded from a dummy carry the Ids handed
                    // out during expansion.
                    foreach (MenuEtikettendruckConfigItem itemConfig in item.ConfigItems)
                    {
                        var etikettConfigItem = new EtikettConfig
                        {
                            Report = itemConfig.Bericht,
                            Printer = itemConfig.Drucker,
                            Id = itemConfig.Id
                        };

                        EtikettConfigData.Save(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(),
                         _mandant.Id, etikettConfigItem);

                    }
                }


            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Prepares article labels in base-article or range mode. A dummy row is expanded first,
        /// then the rows are grouped per article and variant. Each group passes its usable rows to
        /// EtikettenDruckManager.Prepare, and the job identifiers are copied back onto the rows
        /// afterwards.
        /// </summary>
        private void PreparePrintArtikel(DataContainers.MenuEtikettendruckItem item)
        {
            // The dummy expansion has to run first; otherwise the grouping below would see the row
            // without an article number instead of one row per article.
            PreparePrintArtikelConfigDummy(item);

            // One manager collects all groups, so the whole run results in a single job, and
            // ExecutePrepare is called only once after the loops.
            EtikettenDruckManager manager = new EtikettenDruckManager(_mandant, item.UserName, EtikettModes.SingleModus, true);
            manager.Initialize(item.NurStandardEAN);

            // Grouping by article and then by variant id turns, for example, rows for A100/0,
            // A100/0 and A200/0 into two Prepare calls, the first with both A100 configurations.
            foreach (var artgroup in item.ConfigItems.GroupBy(p => p.Artikelnummer))
            {
                foreach (var vargroup in artgroup.GroupBy(p => p.AuspraegungId))
                {
                    List<EtikettConfig> configCol = new List<EtikettConfig>();

                    foreach (MenuEtikettendruckConfigItem configItem in vargroup)
                    {
                        // Rows without a positive count, a report or a printer are left out of
                        // configCol. Prepare is still called for their group, even when the list
                        // ends up empty.
                        if (configItem.Anzahl <= 0)
                            continue;

                        if (string.IsNullOrWhiteSpace(configItem.Bericht))
                            continue;

                        if (string.IsNullOrWhiteSpace(configItem.Drucker))
                            continue;

                        configCol.Add(
                       new EtikettConfig()
                       {
                           Id = configItem.Id,
                           Anzahl = configItem.Anzahl,
                           Preview = item.Vorschau,
                           Printer = configItem.Drucker,
                           Report = configItem.Bericht,
                           StapelDruck = !item.DruckSofort
                       });
                    }

                    // StapelDruck is set to the opposite of DruckSofort, so direct printing means
                    // no batch printing. Customer, sales-price source and the quantity,
                    // reference-number and reference-sign label options apply to every group
                    // alike.
                    manager.Prepare(artgroup.Key, vargroup.Key, item.Kunde, item.KundeVkPreis, item.MengeAufEtikett, item.ReferenznummerAufEtikett, item.ReferenzzeichenAufEtikett, configCol);
                }
            }

            // The prepared labels are marked as not temporary before ExecutePrepare is called.
            manager.DruckEtiketten.ForEach(p => p.IstTemporaer = false);
            manager.ExecutePrepare();

            #region Result Zuordnung: DruckjobId, DruckjobSubId, ConnId
            // Without a job, the method ends before anything is written back, and the item and its
            // rows keep their previous job ids.
            if (manager.DruckJob == null)
                return;

            foreach (MenuEtikettendruckConfigItem itemConfig in item.ConfigItems)
            {
                // Each config row takes the first label with the same article, variant id, report
                // and printer. Unlike the charge and variant paths, this match does not also
                // require a label ID above 0.
                DruckArtikelItem resultItem = manager.DruckEtiketten.FirstOrDefault(p => p.Artikelnummer == itemConfig.Artikelnummer
                     && p.AuspraegungId == itemConfig.AuspraegungId
                     && p.BerichtName == itemConfig.Bericht
                     && p.DruckerName == itemConfig.Drucker);

                if (resultItem != null)
                {
                    itemConfig.ConnId = resultItem.ConnID;
                    itemConfig.DruckjobId = resultItem.DruckJobId;
                    itemConfig.DruckjobSubId = resultItem.ID;
                }
            }

            item.DruckjobId = manager.DruckJob.Id;
            item.ConnId = manager.ConnId;
            #endregion
        }


        /// <summary>
        /// Replaces the first row that has report, printer and a positive count but no article
        /// number with one row per article in the ArtikelnummerVon to ArtikelnummerBis range. Each
        /// new row copies the dummy's report, printer and count. When no such row exists, nothing
        /// changes; later dummy rows are not expanded.
        /// </summary>
        private void PreparePrintArtikelConfigDummy(DataContainers.MenuEtikettendruckItem item)
        {
            try
            {
                if (item.ConfigItems.Any(p => !String.IsNullOrWhiteSpace(p.Bericht)
                    && !String.IsNullOrWhiteSpace(p.Drucker)
                    && p.Anzahl > 0
                    && String.IsNullOrWhiteSpace(p.Artikelnummer)))
                {
                    var configItem = item.ConfigItems.FirstOrDefault(p => !String.IsNullOrWhiteSpace(p.Bericht)
                            && !String.IsNullOrWhiteSpace(p.Drucker)
                            && p.Anzahl > 0
                            && string.IsNullOrWhiteSpace(p.Artikelnummer)); //ConfigDummy

                    if (configItem != null)
                    {
                        #region Artikelnummern / Artikelnummer Von/Bis

                        QueryParameterList paramList = new QueryParameterList();
                        paramList.AddClauseParameter(new ClauseParameter("Mandant", _mandant.Id, ClauseParameterComparisonType.Equal));
                        paramList.AddClauseParameter(new ClauseParameter("Artikelnummer", item.ArtikelnummerVon, item.ArtikelnummerBis, ClauseParameterComparisonType.Between));
                        ArtikelSet artikelSet = _mandant.MainDevice.Entities.Artikel.GetList(paramList);

                        #region Rekursive insert Artikelnummern mit Drucker/Bericht
                        // Every article the query returns is added, with no Aktiv filter. All rows
                        // get variant id 0, so variants are never expanded here.
                        foreach (ArtikelItem artikel in artikelSet)
                        {
                            // The post-increment gives each new row the dummy's current Id and
                            // then raises the dummy's Id. A dummy with Id 0 and three articles
                            // yields Ids 0, 1 and 2 and ends at 3 before it is removed.
                            var artItem = new DataContainers.MenuEtikettendruckConfigItem
                            {
                                Id = configItem.Id++, // wichtig! ID hochsetzen
                                Bericht = configItem.Bericht,
                                Drucker = configItem.Drucker,
                                Anzahl = configItem.Anzahl,
                                Artikelnummer = artikel.Artikelnummer,
                                AuspraegungId = 0
                            };
                            item.ConfigItems.Add(artItem);
                        }
                        
                        // The dummy leaves the set last, so it cannot be matched again by the
                        // grouping in PreparePrintArtikel.
                        item.ConfigItems.Remove(configItem); //Aus dem Array löschen Dummy
                        #endregion
                        #endregion
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Prepares charge and serial labels for one article. It expands a dummy row into
        /// per-charge and per-serial rows, builds the selection collection, and returns without
        /// creating a manager when nothing is selected. It then groups rows by article and
        /// charge/serial and passes each group's matching selection entries to Prepare.
        /// </summary>
        private void PreparePrintChargenSeriennummern(DataContainers.MenuEtikettendruckItem item)
        {
            PreparePrintChargenSeriennummernConfigDummy(item);

            ChargeSerienNrItemCollection chargenSeriennummerCol = FillChargenSeriennummernCollection(item);

            // An empty selection returns before any job is created, so the item keeps its earlier
            // DruckjobId.
            if (chargenSeriennummerCol.Count <= 0)
                return;

            EtikettenDruckManager manager = new EtikettenDruckManager(_mandant, item.UserName, EtikettModes.SingleModus, true);
            manager.Initialize(item.NurStandardEAN);

            foreach (var artgroup in item.ConfigItems.GroupBy(p => p.Artikelnummer))
            {
                // The group key is the charge or serial text, so every charge and every serial
                // gets its own Prepare call with only its own configurations.
                foreach (var chargegroup in artgroup.GroupBy(p => p.ChargeSeriennummer))
                {
                    List<EtikettConfig> configCol = new List<EtikettConfig>();

                    foreach (MenuEtikettendruckConfigItem configItem in chargegroup)
                    {
                        if (configItem.Anzahl <= 0)
                            continue;

                        if (string.IsNullOrWhiteSpace(configItem.Bericht))
                            continue;

                        if (string.IsNullOrWhiteSpace(configItem.Drucker))
                            continue;

                        configCol.Add(
                       new EtikettConfig()
                       {
                           Id = configItem.Id,
                           Anzahl = configItem.Anzahl,
                           Preview = item.Vorschau,
                           Printer = configItem.Drucker,
                           Report = configItem.Bericht,
                           StapelDruck = !item.DruckSofort
                       });
                    }
                    // The first row of the group decides which selection entries go to Prepare:
                    // those with the same article number, variant id and charge/serial text.
                    ChargeSerienNrItemCollection chargeSerienItemList = new ChargeSerienNrItemCollection();
                    chargeSerienItemList.AddRange(chargenSeriennummerCol.Where(p => p.Artikelnummer == chargegroup.First().Artikelnummer
                        && p.AuspraegungId == chargegroup.First().AuspraegungId
                        && p.ChargeSerienNr == chargegroup.First().ChargeSeriennummer));

                    manager.Prepare(chargeSerienItemList, item.Kunde, item.KundeVkPreis, item.MengeAufEtikett, item.ReferenznummerAufEtikett, item.ReferenzzeichenAufEtikett,configCol);
                }
            }

            manager.DruckEtiketten.ForEach(p => p.IstTemporaer = false);
            manager.ExecutePrepare();

            #region Result -> Zuteilung: DruckjobId, DruckjobSubId, ConnId
            if (manager.DruckJob == null)
                return;

            foreach (MenuEtikettendruckConfigItem itemConfig in item.ConfigItems)
            {
                // The ID > 0 condition keeps labels without a positive id from being written back
                // to a row, so such rows keep their previous job ids.
                DruckArtikelItem resultItem = manager.DruckEtiketten.FirstOrDefault(p => p.Artikelnummer == itemConfig.Artikelnummer
                     && p.AuspraegungId == itemConfig.AuspraegungId
                     && p.ChargeSeriennummer == itemConfig.ChargeSeriennummer
                     && p.BerichtName == itemConfig.Bericht
                     && p.DruckerName == itemConfig.Drucker && p.ID > 0);

                if (resultItem != null)
                {
                    itemConfig.ConnId = resultItem.ConnID;
                    itemConfig.DruckjobId = resultItem.DruckJobId;
                    itemConfig.DruckjobSubId = resultItem.ID;
                }
            }
            item.DruckjobId = manager.DruckJob.Id;
            item.ConnId = manager.ConnId;
            #endregion

        }

        /// <summary>
        /// Replaces the first row that has report, printer and a positive count but neither article
        /// nor charge/serial with one row per selection: each charge above zero from stock and from
        /// free input, and each selected serial from both lists. Every new row copies the dummy's
        /// report, printer and count, not the charge quantity.
        /// </summary>
        private void PreparePrintChargenSeriennummernConfigDummy(DataContainers.MenuEtikettendruckItem item)
        {
            try
            {
                if (item.ConfigItems.Any(p => !String.IsNullOrWhiteSpace(p.Bericht)
                    && !String.IsNullOrWhiteSpace(p.Drucker)
                    && p.Anzahl > 0
                    && String.IsNullOrWhiteSpace(p.Artikelnummer)
                    && String.IsNullOrWhiteSpace(p.ChargeSeriennummer))) //ConfigDummy
                {
                    var configItem = item.ConfigItems.FirstOrDefault(p => !String.IsNullOrWhiteSpace(p.Bericht)
                            && !String.IsNullOrWhiteSpace(p.Drucker)
                            && p.Anzahl > 0
                            && string.IsNullOrWhiteSpace(p.Artikelnummer)
                            && string.IsNullOrWhiteSpace(p.ChargeSeriennummer));

                    if (configItem != null)
                    {
                        #region Charge Standard
                        // Charge rows also copy the charge's expiry date. The serial loops below
                        // leave Verfallsdatum unset.
                        foreach (MenuEtikettendruckChargenSerienNrItem chargeItem in item.ArtikelChargenItems.Where(p => p.Menge > 0))
                        {
                            var chargeConfigItem = new DataContainers.MenuEtikettendruckConfigItem
                            {
                                Id = configItem.Id++, // wichtig! ID hochsetzen
                                Bericht = configItem.Bericht,
                                Drucker = configItem.Drucker,
                                Anzahl = configItem.Anzahl,
                                Artikelnummer = chargeItem.Artikelnummer,
                                AuspraegungId = chargeItem.AuspraegungId,
                                ChargeSeriennummer = chargeItem.Charge,
                                Verfallsdatum = chargeItem.Verfallsdatum                               
                            };
                            item.ConfigItems.Add(chargeConfigItem);
                        }
                        #endregion

                        #region Charge FreeInput
                        foreach (MenuEtikettendruckChargenSerienNrItem chargeItem in item.ArtikelChargenItemsFreeInput.Where(p => p.Menge > 0))
                        {
                            var chargeConfigItem = new DataContainers.MenuEtikettendruckConfigItem
                            {
                                Id = configItem.Id++, // wichtig! ID hochsetzen
                                Bericht = configItem.Bericht,
                                Drucker = configItem.Drucker,
                                Anzahl = configItem.Anzahl,
                                Artikelnummer = chargeItem.Artikelnummer,
                                AuspraegungId = chargeItem.AuspraegungId,
                                ChargeSeriennummer = chargeItem.Charge,
                                Verfallsdatum = chargeItem.Verfallsdatum
                            };
                            item.ConfigItems.Add(chargeConfigItem);
                        }
                        #endregion


                        #region Seriennummer Standard
                        // All four loops take Ids from the same dummy counter. Two charges and one
                        // serial starting from Id 0 get 0, 1 and 2.
                        foreach (MenuEtikettendruckChargenSerienNrItem seriennrItem in item.ArtikelSeriennummernItems.Where(p => p.Ausgewaehlt == true))
                        {
                            var seriennrConfigItem = new DataContainers.MenuEtikettendruckConfigItem
                            {
                                Id = configItem.Id++, // wichtig! ID hochsetzen
                                Bericht = configItem.Bericht,
                                Drucker = configItem.Drucker,
                                Anzahl = configItem.Anzahl,
                                Artikelnummer = seriennrItem.Artikelnummer,
                                AuspraegungId = seriennrItem.AuspraegungId,
                                ChargeSeriennummer = seriennrItem.Seriennummer
                            };
                            item.ConfigItems.Add(seriennrConfigItem);
                        }
                        #endregion

                        #region Seriennummer FreeInput
                        foreach (MenuEtikettendruckChargenSerienNrItem seriennrItem in item.ArtikelSeriennummernItemsFreeInput.Where(p => p.Ausgewaehlt == true))
                        {
                            var seriennrConfigItem = new DataContainers.MenuEtikettendruckConfigItem
                            {
                                Id = configItem.Id++, // wichtig! ID hochsetzen
                                Bericht = configItem.Bericht,
                                Drucker = configItem.Drucker,
                                Anzahl = configItem.Anzahl,
                                Artikelnummer = seriennrItem.Artikelnummer,
                                AuspraegungId = seriennrItem.AuspraegungId,
                                ChargeSeriennummer = seriennrItem.Seriennummer
                            };
                            item.ConfigItems.Add(seriennrConfigItem);
                        }
                        #endregion
                        // Removing the dummy at the end leaves only per-charge and per-serial rows
                        // for the grouping in PreparePrintChargenSeriennummern.
                        item.ConfigItems.Remove(configItem); //Aus dem Array löschen Dummy
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Prepares variant labels for one article. It expands a dummy row into one row per variant
        /// with a quantity, returns when no variant has a quantity, groups rows by article and
        /// variant id, and prepares each group with the matching variant entry.
        /// </summary>
        private void PreparePrintArtikelvarianten(DataContainers.MenuEtikettendruckItem item)
        {
            PreparePrintArtikelvariantenConfigDummy(item);

            VariantenItemCollection varianteCol = FillVariantenCollection(item);

            // Without a variant above zero, no manager is created and the item keeps its job ids.
            if (varianteCol.Count <= 0)
                return;

            EtikettenDruckManager manager = new EtikettenDruckManager(_mandant, item.UserName, EtikettModes.SingleModus, true);
            manager.Initialize(item.NurStandardEAN);

            foreach (var artgroup in item.ConfigItems.GroupBy(p => p.Artikelnummer))
            {
                foreach (var vargroup in artgroup.GroupBy(p => p.AuspraegungId))
                {
                    List<EtikettConfig> configCol = new List<EtikettConfig>();

                    foreach (MenuEtikettendruckConfigItem configItem in vargroup)
                    {
                        if (configItem.Anzahl <= 0)
                            continue;

                        if (string.IsNullOrWhiteSpace(configItem.Bericht))
                            continue;

                        if (string.IsNullOrWhiteSpace(configItem.Drucker))
                            continue;

                        configCol.Add(
                       new EtikettConfig()
                       {
                           Id = configItem.Id,
                           Anzahl = configItem.Anzahl,
                           Preview = item.Vorschau,
                           Printer = configItem.Drucker,
                           Report = configItem.Bericht,
                           StapelDruck = !item.DruckSofort
                       });
                    }

                    VariantenItemCollection subVarCol = new VariantenItemCollection();
                    // Each Prepare call gets a one-entry collection holding the first variant
                    // entry for the group's article and variant id.
                    subVarCol.Add(varianteCol.FirstOrDefault(p => p.Artikelnummer == artgroup.Key && p.AuspraegungId == vargroup.Key)); //ArtikelGrundartikel
                    
                    manager.Prepare(subVarCol, item.Kunde, item.KundeVkPreis, item.MengeAufEtikett, item.ReferenznummerAufEtikett, item.ReferenzzeichenAufEtikett, configCol);
                }
            }

            manager.DruckEtiketten.ForEach(p => p.IstTemporaer = false);
            manager.ExecutePrepare();

            #region Result Zuordnung: DruckjobId, DruckjobSubId, ConnId
            if (manager.DruckJob == null)
                return;

            foreach (MenuEtikettendruckConfigItem itemConfig in item.ConfigItems)
            {
                // Write-back uses the same match as PreparePrintArtikel plus a label ID above 0.
                // Charge text plays no part in variant mode.
                DruckArtikelItem resultItem = manager.DruckEtiketten.FirstOrDefault(p => p.Artikelnummer == itemConfig.Artikelnummer
                         && p.AuspraegungId == itemConfig.AuspraegungId
                         && p.BerichtName == itemConfig.Bericht
                         && p.DruckerName == itemConfig.Drucker && p.ID > 0);

                if (resultItem != null)
                {
                    itemConfig.ConnId = resultItem.ConnID;
                    itemConfig.DruckjobId = resultItem.DruckJobId;
                    itemConfig.DruckjobSubId = resultItem.ID;
                }
            }

            item.DruckjobId = manager.DruckJob.Id;
            item.ConnId = manager.ConnId;
            #endregion

        }

        /// <summary>
        /// Expands the first row with report, printer, a positive count and no article number into
        /// one row per variant whose quantity is above zero, copying report, printer and count. The
        /// row then carries that variant's article number and variant id. Ids come from the dummy
        /// counter as in the other dummy methods, and the dummy is removed afterwards.
        /// </summary>
        private void PreparePrintArtikelvariantenConfigDummy(DataContainers.MenuEtikettendruckItem item)
        {
            try
            {
                if (item.ConfigItems.Any(p=> !String.IsNullOrWhiteSpace(p.Bericht) && !String.IsNullOrWhiteSpace(p.Drucker) && p.Anzahl > 0 && String.IsNullOrWhiteSpace(p.Artikelnummer))) //ConfigDummy
                {
                    var configItem = item.ConfigItems.FirstOrDefault(p => !String.IsNullOrWhiteSpace(p.Bericht)
                                        && !String.IsNullOrWhiteSpace(p.Drucker)
                                        && p.Anzahl > 0
                                        && String.IsNullOrWhiteSpace(p.Artikelnummer));

                    if(configItem != null)
                    {
                        #region Varianten
                        foreach (MenuEtikettendruckVariantenItem varianteItem in item.ArtikelVariantenItems.Where(p => p.Menge > 0))
                        {
                            var varianteConfigItem = new DataContainers.MenuEtikettendruckConfigItem
                            {
                                Id = configItem.Id++, // wichtig! ID hochsetzen
                                Bericht = configItem.Bericht,
                                Drucker = configItem.Drucker,
                                Anzahl = configItem.Anzahl,
                                Artikelnummer = varianteItem.Artikelnummer,
                                AuspraegungId = varianteItem.AuspraegungId
                            };
                            item.ConfigItems.Add(varianteConfigItem);
                        }
                        #endregion
                        // Removing the dummy keeps the article-less row out of the article/variant
                        // grouping in PreparePrintArtikelvarianten.
                        item.ConfigItems.Remove(configItem); //Aus dem Array löschen Dummy
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }


        /// <summary>
        /// Converts the dialog's selection into the collection EtikettenDruckManager.Prepare takes.
        /// It applies the same obligation thresholds as ExecuteRecalcItem and Validate: level 2 for
        /// stock picks, level 1 for free input. The article master record is read before the mode
        /// check because both levels come from it.
        /// </summary>
        private ChargeSerienNrItemCollection FillChargenSeriennummernCollection(DataContainers.MenuEtikettendruckItem item)
        {
            ArtikelItem subItem = _mandant.MainDevice.Entities.Artikel.GetItem(item.ArtikelnummerVon, _mandant.Id);

            ChargeSerienNrItemCollection chargenSerienNrCol = new ChargeSerienNrItemCollection();
            short chargenpflicht = subItem.ChargenpflichtValue;
            short nachweispficht = subItem.NachweispflichtValue;

            // Outside charge/serial printing, the result is an empty collection, which makes
            // PreparePrintChargenSeriennummern return without a job.
            if (!item.ChargeSerienNrDrucken)
                return (chargenSerienNrCol);

            try
            {
                if (!item.FreieChargeSerienNrEingabe)
                {
                    // Charges carry their own quantity and expiry date. Each selected serial gets
                    // quantity 1, so three ticked serials give three entries of 1. The stored mode
                    // number is cast to ChargeSerienNrModes.
                    if (chargenpflicht >= 2)
                        item.ArtikelChargenItems.Where(p => p.Menge > 0).ForEach(p => chargenSerienNrCol.Add(new ChargeSerienNrItem
                        {
                            Artikelnummer = p.Artikelnummer,
                            ChargeSerienNrModus = (ChargeSerienNrModes)p.ChargeSerienNrModus,
                            Chargenpflicht = (chargenpflicht),
                            ChargeSerienNr = p.Charge,
                            Verfallsdatum = p.Verfallsdatum,
                            Menge = p.Menge
                        })); //Modus: Charge

                    if (nachweispficht >= 2)
                        item.ArtikelSeriennummernItems.Where(p => p.Ausgewaehlt == true).ForEach(p => chargenSerienNrCol.Add(new ChargeSerienNrItem
                        {
                            Artikelnummer = p.Artikelnummer,
                            ChargeSerienNrModus = (ChargeSerienNrModes)p.ChargeSerienNrModus,
                            Nachweispflicht = (nachweispficht),
                            ChargeSerienNr = p.Seriennummer,
                            Menge = 1M
                        })); //ChargeSeriennummerModus = 2 = Seriennummer
                }
                else
                {
                    // Free input uses the same mapping from the free-input lists, with the lower
                    // threshold of level 1. The typed expiry dates are used, including any that
                    // ExecuteRecalcItem filled in from the database.
                    if (chargenpflicht >= 1)
                        item.ArtikelChargenItemsFreeInput.Where(p => p.Menge > 0).ForEach(p => chargenSerienNrCol.Add(new ChargeSerienNrItem
                        {
                            Artikelnummer = p.Artikelnummer,
                            ChargeSerienNrModus = (ChargeSerienNrModes)p.ChargeSerienNrModus,
                            Chargenpflicht = (chargenpflicht),
                            ChargeSerienNr = p.Charge,
                            Verfallsdatum = p.Verfallsdatum,
                            Menge = p.Menge
                        })); //Modus: Charge

                    if (nachweispficht >= 1)
                        item.ArtikelSeriennummernItemsFreeInput.Where(p => p.Ausgewaehlt == true).ForEach(p => chargenSerienNrCol.Add(new ChargeSerienNrItem
                        {
                            Artikelnummer = p.Artikelnummer,
                            ChargeSerienNrModus = (ChargeSerienNrModes)p.ChargeSerienNrModus,
                            Nachweispflicht = (nachweispficht),
                            ChargeSerienNr = p.Seriennummer,
                            Menge = 1M
                        })); //ChargeSeriennummerModus = 2 = Seriennummer
                }
                return (chargenSerienNrCol);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Returns one VariantenItem per variant row whose quantity is above zero, carrying article
        /// number, variant id and quantity. PreparePrintArtikelvarianten returns without a job when
        /// this list is empty.
        /// </summary>
        private VariantenItemCollection FillVariantenCollection(DataContainers.MenuEtikettendruckItem item)
        {
            ArtikelItem artikelItem = _mandant.MainDevice.Entities.Artikel.GetItem(item.ArtikelnummerVon, _mandant.Id);
            ArtikelItem artikelgrundItem = _mandant.MainDevice.Entities.Artikel.GetItem(item.ArtikelnummerVon, _mandant.Id);

            VariantenItemCollection variantenCol = new VariantenItemCollection();
            try
            {
                item.ArtikelVariantenItems.Where(p => p.Menge > 0).ForEach(p => variantenCol.Add(new VariantenItem { Artikelnummer = p.Artikelnummer, AuspraegungId = p.AuspraegungId, Menge = p.Menge }));

                return (variantenCol);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }


        #endregion
        #endregion
    }
}
