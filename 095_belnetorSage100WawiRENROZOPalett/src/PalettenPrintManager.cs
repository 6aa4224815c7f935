/*
 * Turns pallets into printable label rows, stores them as a print job and prints them. AddPaletten
 * adds customer, header and language data to each pallet. It then takes the given print
 * configurations or looks them up by pallet type, splits them into one configuration per copy, and
 * adds one pallet clone per copy to DruckPaletten, collecting configuration errors in Errors.
 * Execute creates the job once and inserts the rows between two GARRITIX hooks. Print sends the
 * rows to the print engine and marks each one printed. LoadDruckPaletten refills the rows from an
 * existing job instead, so Print can follow it without AddPaletten.
 */
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Print;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Print;
using belnetor.Shared.Data;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten
{
    /// <summary>
    /// Collects pallets to print with one row per label copy, stores them as a print job and prints
    /// them. Errors and GarritixProperties are created lazily on first access, so they are never null.
    /// </summary>
    public class PalettenPrintManager
    {
        ParameterBag _garritixProperties = null;
        public ParameterBag GarritixProperties
        {
            get
            {
                if (_garritixProperties == null)
                    _garritixProperties = new ParameterBag();
                return _garritixProperties;
            }
        }

        ApplicationStateInfo _errors = null;
        public ApplicationStateInfo Errors
        {
            get
            {
                if (_errors == null)
                    _errors = new ApplicationStateInfo();
                return _errors;
            }
        }

        /// <summary>
        /// Rows add up across AddPaletten calls; only LoadDruckPaletten clears the list, and
        /// Execute and Print always work on its whole content.
        /// </summary>
        List<DruckPaletteItem> _druckPaletten = null;
        public List<DruckPaletteItem> DruckPaletten
        {
            get
            {
                if (_druckPaletten == null)
                    _druckPaletten = new List<DruckPaletteItem>();
                return _druckPaletten;
            }
        }

        /// <summary>
        /// Null until Execute creates a job or LoadDruckPaletten reads one; later Execute calls
        /// reuse it.
        /// </summary>
        DruckJobItem _druckJob = null;
        public DruckJobItem DruckJob
        {
            get { return _druckJob; }
        }

        /// <summary>
        /// Returns the configurations for one pallet by its kind, or null when a normal pallet has
        /// no positions. The three checks are not exclusive: if several flags are set, a later
        /// check overwrites the earlier result, so normal wins over mixed and mixed wins over
        /// parent.
        /// </summary>
        private static List<DruckConfig> InitDruckConfigs(Mandant man, DruckPaletteItem palette, bool vk, string kto)
        {
            List<DruckConfig> configs = null;
            try
            {
                if (palette.IstVaterPalette)
                    configs = new List<DruckConfig>() { PalDruckConfigData.GetForVaterFromMandantProperties(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id) };

                if (palette.IstMischpalette)
                    configs = new List<DruckConfig>() { PalDruckConfigData.GetForMischpalette(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id) };

                if (palette.IstNormalePalette)
                {
                    // The article of the first position with a positive base quantity decides the
                    // configuration; e.g. quantities null, 0, 5 pick the third position, while all
                    // null or zero fall back to the first position.
                    var posMitMenge = palette.Positionen.FirstOrDefault(b => b.MengeBasis.GetValueOrDefault() > 0);

                    if (posMitMenge == null && palette.Positionen.Any())
                        posMitMenge = palette.Positionen[0];

                    if (posMitMenge == null)
                        return null;

                    configs = PalDruckConfigData.GetForArtikel(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, posMitMenge.Artikelnummer, posMitMenge.AuspraegungID.GetValueOrDefault(), vk, kto);
                }

                return configs;
            }
            finally
            {
                // Runs on every exit, including the early null return and exceptions, so every
                // pallet left without configuration leaves a warning in the trace log.
                if (configs == null || configs?.Count == 0)
                    TraceLog.LogWarning("No Print configuration initialized for palette: " + palette.CollectionKey);
            }
        }

        /// <summary>
        /// Adds one clone of the pallet per configuration. A failing configuration is recorded as
        /// error 25020 and skipped, while the remaining configurations are still added.
        /// </summary>
        private void AddPalette(DruckPaletteItem pal, List<DruckConfig> cfgs, bool supressPreview)
        {
            for (int i = 0; i <= cfgs.Count - 1; i++)
            {
                try
                {
                    var cfg = cfgs[i];

                    if (!cfg.IsValid)
                        throw new OfficeLineException(String.Format(Properties.Resources.ErrDruckerConfigNotValid, cfg.Printer ?? "nicht definiert", cfg.Report ?? "nicht definiert", cfg.Quantity));

                    // Preview is switched off on the configuration object itself, so the change
                    // also stays in the list the caller passed in.
                    if (supressPreview)
                        cfg.Preview = false;

                    // Each copy gets its own clone, so the configuration set on it does not touch
                    // the other rows of the same pallet.
                    var pCloned = pal.Clone(true);
                    pCloned.SetDruckConfig(cfg);

                    DruckPaletten.Add(pCloned);
                }
                catch (Exception e)
                {
                    Errors.AppendError(25020, e.Message);
                }
            }
        }

        /// <summary>
        /// Runs after SplitDruckConfigs. Configurations that have a report and a printer but no
        /// quantity get quantity 1. This matters when no configuration had a quantity, because
        /// SplitDruckConfigs then returns the input list unchanged.
        /// </summary>
        private static void RefreshConfigs(Mandant man, DruckPaletteItem pal, List<DruckConfig> cfgs, bool vk, string kto)
        {
            cfgs.Where(b => b.Quantity.GetValueOrDefault() == 0 && !String.IsNullOrWhiteSpace(b.Report) && !String.IsNullOrWhiteSpace(b.Printer)).ForEach(b => b.Quantity = 1);

            // The pallet's configurations are looked up again here, even when they were passed in.
            // Each invalid configuration then gets InitFromIfEmpty with every looked-up
            // configuration in turn; a null lookup leaves them as they are.
            var localCfgs = InitDruckConfigs(man, pal, vk, kto);
            if (localCfgs == null)
                return;
            cfgs.Where(c => !c.IsValid).ForEach(cfg => localCfgs.ForEach(c => cfg.InitFromIfEmpty(c)));
        }

        private void RefreshLanguage(Mandant man, DruckPaletteItem item)
        {
            // Nothing is translated when the pallet has no language or already uses the mandant
            // language. AddPaletten sets the pallet language to the mandant language just before,
            // so translation happens only if a call in between changed it.
            if (String.IsNullOrWhiteSpace(item.Sprache) || item.Sprache == man.PropertyManager.PropertiesAllUsers.Sprache)
                return;

            foreach (PalettePosItem positem in item.Positionen)
                RefreshLanguage(man, (DruckPalettePosItem)positem);
        }

        /// <summary>
        /// Recurses into sub-positions first, then translates the units and replaces the
        /// descriptions with the article's descriptions in the pallet's language.
        /// </summary>
        private void RefreshLanguage(Mandant man, DruckPalettePosItem item)
        {
            foreach (PalettePosItem positem in item.SubPositionen)
                RefreshLanguage(man, (DruckPalettePosItem)positem);

            // Mengeneinheit der Palettenpos
            item.Mengeneinheit = man.TranslationService.GetTranslation(item.ParentPalette.Sprache, ConversionHelper.ToString(item.Mengeneinheit), false);
            item.MEHandelseinheit = man.TranslationService.GetTranslation(item.ParentPalette.Sprache, ConversionHelper.ToString(item.MEHandelseinheit), false);
            item.MEVerbrauchereinheit = man.TranslationService.GetTranslation(item.ParentPalette.Sprache, ConversionHelper.ToString(item.MEVerbrauchereinheit), false);
            item.UrsprungsME = man.TranslationService.GetTranslation(item.ParentPalette.Sprache, ConversionHelper.ToString(item.UrsprungsME), false);
            // Mengeneinheit der Basiseinheit vom Artikel
            item.MengeBasisEinheit = man.TranslationService.GetTranslation(item.ParentPalette.Sprache, ConversionHelper.ToString(item.MengeBasisEinheit), false);
            // Mengeneinheit vom Einkauf vom Artikel
            item.MengeEKEinheit = man.TranslationService.GetTranslation(item.ParentPalette.Sprache, ConversionHelper.ToString(item.MengeEKEinheit), false);
            // Mengeneinheit vom Verkauf vom Artikel
            item.MengeVKEinheit = man.TranslationService.GetTranslation(item.ParentPalette.Sprache, ConversionHelper.ToString(item.MengeVKEinheit), false);
            // Mengeneinheit vom Lager vom Artikel
            item.MengeLagerEinheit = man.TranslationService.GetTranslation(item.ParentPalette.Sprache, ConversionHelper.ToString(item.MengeLagerEinheit), false);
            // Mengeneinheit vom Verpackung vom Artikel
            item.MengeVPEinheit = man.TranslationService.GetTranslation(item.ParentPalette.Sprache, ConversionHelper.ToString(item.MengeVPEinheit), false);

            // Artikelbezeichnungen in andere Sprache holen und falls vorhanden hier anstelle der immer in deutsch gedruckten Bezeichnungen einsetzen
            var art = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, item.Artikelnummer, true);

            if (art == null)
                return;

            // Languages are compared case-insensitively via ToLower. A missing article or a
            // missing translation keeps the existing descriptions.
            var artB = art.Bezeichnungen.FirstOrDefault(b => b.Sprache.ToLower() == item.ParentPalette.Sprache.ToLower());

            if (artB == null)
                return;

            // Only non-blank translated descriptions replace the existing ones, so a translation
            // with an empty second line keeps the current second description.
            if (!String.IsNullOrWhiteSpace(artB.Bezeichnung1))
                item.Bezeichnung1 = artB.Bezeichnung1;

            if (!String.IsNullOrWhiteSpace(artB.Bezeichnung2))
                item.Bezeichnung2 = artB.Bezeichnung2;
        }

        /// <summary>
        /// Can be called several times, and the rows add up. When configs is given, the same list
        /// is used for every pallet; otherwise each pallet's configuration is looked up with the
        /// customer account.
        /// </summary>
        public void AddPaletten(Mandant man, List<PaletteItem> paletten, bool supressPreview, List<DruckConfig> configs = null /* kann von extern3 vorgegeben werden */)
        {
            foreach (PaletteItem palItem in paletten)
            {
                var pal = DruckPaletteItem.FromPalette(palItem);
                pal.Sprache = man.PropertyManager.PropertiesAllUsers.Sprache;

                // When the causing sales position id is missing or zero, it is derived from the
                // production order. The sales process id and the customer details then follow from
                // that position id.
                if (pal.PpsVkVerursacherBelPosID.GetValueOrDefault() == 0) // für shaping falsch versorgt
                    pal.PpsVkVerursacherBelPosID = PalettenEtikettenData.GetVKBelPosIdVerursacherByFaBelId(man, pal.ProdAuftragNr.GetValueOrDefault());
                    
                pal.PpsVkVerursacherVorID = PalettenEtikettenData.GetVKVorgangIdByBelPosId(man, pal.PpsVkVerursacherBelPosID.GetValueOrDefault());
                PalettenEtikettenData.RefreshKundenDetailsByVerursacherBelPosId(man, pal.PpsVkVerursacherBelPosID.GetValueOrDefault(), pal);

                // die 2 Kopfzeilen werden für die Druckreports 16, 17, 19 u 20 benötigt
                pal.AbsenderKopfzeile1 = ConversionHelper.ToString(man.PropertyManager.GetValue(1));
                pal.AbsenderKopfzeile2 = string.Empty;
                // The recipient header joins both customer name lines with a line break; the
                // second header line is the formatted customer address.
                pal.EmpfaengerKopfzeile1 = palItem.KundeName1 + Environment.NewLine + palItem.KundeName2;
                pal.EmpfaengerKopfzeile2 = man.AdressManager.AdressFormatter.Format((short)2, "", "", "", "", palItem.KundeStrasse, palItem.KundeLand, palItem.KundePLZ, palItem.KundeOrt);

                // Druckkonfiguration einlesen (config=null dann, wenn aus Extern kommend)
                var palConfigs = configs;
                if (palConfigs == null)
                    palConfigs = InitDruckConfigs(man, pal, false, palItem.Kunde);

                // A null result means there is no configuration at all. An empty list passes
                // through and simply yields no rows.
                var cfgs = SplitDruckConfigs(palConfigs);
                // A pallet without configuration is skipped, and the remaining pallets are still
                // processed.
                if (cfgs == null)
                    continue;

                // Translation runs on the pallet before cloning, so every row of this pallet
                // carries the translated texts.
                RefreshLanguage(man, pal);
                RefreshConfigs(man, pal, cfgs, false, palItem.Kunde);

                AddPalette(pal, cfgs, supressPreview);
            }

            // Verfallsdaten für Paletten und polyboxen bestimmen wenn über Chargenverwaltung gesteuert
            DruckPaletteData.InitVerfallsdatum(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, DruckPaletten);
        }

        /// <summary>
        /// Does nothing without pallets. A job is created only once, so repeated calls reuse the
        /// same job id. The GARRITIX hooks run directly before and after the insert.
        /// </summary>
        public void Execute(Mandant man, string mitarbeiterNummer)
        {
            if (!DruckPaletten.Any())
                return;

            if (_druckJob == null)
                _druckJob = DruckJobData.Create(man.Id, mitarbeiterNummer);
            
            // Both hooks get a context built on this manager. The insert between them stores every
            // row of DruckPaletten under the job, together with the current connection id.
            man.ExecuteGARRITIX("belnetorPalettenPrintManagerBeforeExecute", new GARRITIXContextPalettenManagerPrintPrepare(this));
            DruckPaletteData.Insert(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.MultiUserServiceMain.ConnectionId, man.Id, DruckPaletten, DruckJob);
            man.ExecuteGARRITIX("belnetorPalettenPrintManagerAfterExecute", new GARRITIXContextPalettenManagerPrintPrepare(this));
        }

        /// <summary>
        /// Print sets none of the row values it passes on (ConnID, DruckJobId, Versandeinheit,
        /// Belegjahr, ID, printer settings); it uses them as the rows hold them.
        /// </summary>
        public void Print(Mandant man, bool printAsynch = false)
        {
            short verSeLight = ConversionHelper.ToInt16(man.PropertyManager.GetValue(250203963));
            List<DruckPaletteItem> druckVersandeinheiten = new List<DruckPaletteItem>();

            // single Drucklauf je Versandeinheit bei VSE Light
            if (verSeLight == 1)
            {
                // When the mandant property read above equals 1, only the first row of each
                // collection key is printed; e.g. rows with keys A, A, B give two print runs
                // instead of three.
                var cKeys = DruckPaletten.Select(p => p.CollectionKey).Distinct();
                cKeys.ForEach(v => druckVersandeinheiten.Add(DruckPaletten.FirstOrDefault(p => p.CollectionKey == v)));
            }
            else // Multidruck je Palette/Poly/Karton
                druckVersandeinheiten.AddRange(DruckPaletten);

            foreach (var etikettenType in druckVersandeinheiten)
            {
                NamedParameters rpParameters = new NamedParameters()
                {
                    new NamedParameter { Name = "rpConnID", DataType = DataTypeSimple.Int32, Value = etikettenType.ConnID.ToString()},
                    new NamedParameter { Name = "rpDruckJobID", DataType = DataTypeSimple.Int32, Value = etikettenType.DruckJobId.ToString()},
                    new NamedParameter { Name = "rpVersandeinheit", DataType = DataTypeSimple.String, Value = etikettenType.Versandeinheit.ToString()},
                    new NamedParameter { Name = "rpBelegjahr", DataType = DataTypeSimple.Int32, Value = etikettenType.Belegjahr.ToString()}
                };

                // Outside light mode the row id limits the report to this single row. In light
                // mode the report gets only the job, connection, shipping unit and year.
                if (verSeLight != 1)
                    rpParameters.Add(new NamedParameter { Name = "rpDruckJobIDSubID", DataType = DataTypeSimple.Int32, Value = etikettenType.ID.ToString() });

                // The row's label count, printer, preview flag and report become the print
                // settings; printAsynch is passed through unchanged.
                DruckConfig dc = new DruckConfig { Quantity = etikettenType.AnzahlEtiketten, Printer = etikettenType.Drucker, Preview = etikettenType.DruckMitVorschau, Report = etikettenType.Bericht, PrintAsynch = printAsynch };
                var pe = new PrintEngine();
                pe.PrintReport(man, dc, rpParameters, "Abf");

                // The printed date is updated per row right after its print call, so in light mode
                // only the first row of each key is updated.
                PaletteData.UpdateGedrucktDatum(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, etikettenType);
            }
        }


        /// <summary>
        /// Replaces the rows with those of a stored job, and exceptions are only logged. When the
        /// job cannot be read, DruckJob becomes null and the rows stay unchanged. When loading the
        /// rows fails, the list stays empty.
        /// </summary>
        public void LoadDruckPaletten(Mandant man, int druckJobId)
        {
            try
            {
                _druckJob = DruckJobData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), druckJobId);
                if (_druckJob == null)
                    throw new ApplicationException(String.Format("Druckjob '{0}' lesen fehlgeschlagen.", druckJobId));

                DruckPaletten.Clear();
                DruckPaletten.AddRange(DruckPaletteData.LoadDruckPaletten(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, druckJobId));
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
            }
        }

        /// <summary>
        /// Expands each configuration into Quantity clones with quantity 1, e.g. one with quantity
        /// 3 gives three rows. Null or zero quantities give no rows. If no rows result at all, the
        /// input list itself is returned, so a pallet whose configurations all lack a quantity
        /// still goes on with the originals.
        /// </summary>
        private static List<DruckConfig> SplitDruckConfigs(List<DruckConfig> configs)
        {
            if (configs == null)
                return null;

            // abh. von Menge für jeden Drucker eine Zeile erzeugen
            var configsToPrint = new List<DruckConfig>();
            configs.ForEach(c =>
            {
                for (int i = 1; i <= c.Quantity; i++)
                {
                    var x = c.Clone();
                    x.Quantity = 1;
                    configsToPrint.Add(x);
                }
            });

            if (configsToPrint == null || !configsToPrint.Any())
                return configs;

            return configsToPrint;
        }
    }
}
