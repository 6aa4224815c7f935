/*
 * Imports unprocessed palette records from the applicator table as pallets and prints a label for
 * each. Execute loads the pending records and passes each to ImportItem. It writes the import or
 * error state back with UpdateImport, then calls Print unless the record suppresses printing.
 * ImportItem finds or creates the pallet, article, variant, batches and serial numbers and hands
 * them to Save, which writes them in one transaction before PaletteCreated is raised. The first
 * record that fails stops the run, and its exception reaches the caller.
 */
using belnetor.RENROZO.Chargen;
using belnetor.RENROZO.Paletten.Jobs;
using belnetor.RENROZO.Seriennummern;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Pps;
using belnetor.Sage100.Wawi.RENROZO.Jobs.Properties;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using belnetor.Shared.Data;
using Renlarex.Core.MultiUser;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Basic;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using belnetor.RENROZO.Paletten;
using ArtikelItem = belnetor.Shared.Data.ArtikelItem;

namespace belnetor.Sage100.Wawi.RENROZO.Jobs
{
	/// <summary>
	/// Passes the client, the manager that saved the pallet and the pallet itself to PaletteCreated
	/// subscribers.
	/// </summary>
	public class PaletteCreatedEventArgs
	{
		public Mandant Mandant { get; }
		public PalettenManager PalettenManager { get; }
		public PaletteItem Palette { get; }

		public PaletteCreatedEventArgs(Mandant man, PalettenManager palManager, PaletteItem palette)
		{
			Mandant = man;
			PalettenManager = palManager;
			this.Palette = palette;
		}
	}

	public class ApplicatorJob : PrepareExecuteProcessBase
	{
		/// <summary>
		/// Lock name passed to AquireSemaphore; with NoWait a second acquisition of this name fails
		/// instead of waiting.
		/// </summary>
		public const string SemaNameApplicatorImport = "Palettenimport vom Applikator";

		public delegate void PaletteCreatedEventHandler(object sender, PaletteCreatedEventArgs e);
		/// <summary>
		/// Wird aufgerufen sobald eine neue Palette erzeugt wurde
		/// </summary>
		public event PaletteCreatedEventHandler PaletteCreated;

		public ApplicatorJob(Mandant man) : base(man)
		{
		}

		/// <summary>
		/// Returns: true=vorhandene Palette aktualisieren, false=Fehlermeldung und Abbruch
		/// </summary>
		private bool UpdateExistingPalette()
		{
			// Reads an integer client setting with 0 as the default argument and casts it to the
			// enum; only the Aktualisieren value lets ImportItem reuse a pallet that already
			// exists.
			LogopackImportVorhandenePalette pal = (LogopackImportVorhandenePalette)belnetor.Shared.Data.MandantPropertyManager.GetIntValue(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), this.Mandant.Id, 250203942, 0);
			return (pal == LogopackImportVorhandenePalette.Aktualisieren);
		}

		public override void Execute()
		{

			try
			{
				// Only records not yet processed are loaded; an empty list returns at once, and
				// the finally block still calls DoMeterRemove.
				List<PalEtiApplikatorPalettenItem> appList = PalEtiApplikatorPalettenData.GetUnprocessed(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction());
				if (appList.Count == 0)
					return;

				Message.DoMeterInit(Resources.MessageProcessingApplicatorImport, appList.Count);

				foreach (PalEtiApplikatorPalettenItem appItem in appList)
				{
					PaletteItem palItem = null;
					try
					{
						// ImportItem may set Belegjahr on appItem itself, so a year set there is
						// stored by UpdateImport below.
						palItem = ImportItem(this.Mandant, appItem);
						appItem.IstImportiert = true;
						// IstAenderungImportiert is set only for records flagged as changed.
						if (appItem.IstGeaendert)
							appItem.IstAenderungImportiert = true;
						Message.DoMeterUpdate();
					}
					catch(Exception ex)
					{
						// The record is marked as failed with the exception text, and the rethrow
						// ends the loop, so later records stay unprocessed until a later run.
						appItem.IstFehler = true;
						appItem.IstImportiert = false;
						appItem.Meldungen = ex.Message;
						throw;
					}
					finally
					{
						// Runs after success and failure alike, so each attempted record has its
						// flags and message stored before the loop goes on or the exception
						// leaves.
						PalEtiApplikatorPalettenData.UpdateImport(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), appItem);
					}
					// The base ImportItem either returns a pallet or throws; a null from an
					// override skips printing for that record.
					if (palItem == null)
						continue;

					// Printing comes after the record's state was written, so a print failure
					// leaves the record marked as imported.
					if (!appItem.IgnoreDruck)
						Print(appItem, palItem);
                }
			}
			catch
			{
				throw;
			}
			finally
			{
				Message.DoMeterRemove();
			}
        }

		private void Print(PalEtiApplikatorPalettenItem appItem, PaletteItem pal)
		{
			PalettenPrintManager palPrint = new PalettenPrintManager();


			// Looks up the employee number for the current user name; the two virtual steps let a
			// subclass change how labels are prepared and sent.
			PrintPrepare(Mandant, Mandant.GetMitarbeiternummer(Mandant.Benutzer.Name), pal, palPrint, appItem);

			Print(Mandant, palPrint);

		}
        public virtual PaletteItem ImportItem(Mandant man, PalEtiApplikatorPalettenItem appItem)
        {
            try
            {
                IDbConnection conn = Mandant.MainDevice.RealConnection();
                IDbTransaction trans = Mandant.MainDevice.RealTransaction();
                short mandant = Mandant.Id;

                // The new pallet, the article lookup and the workstation check use this clone,
                // whose Belegjahr falls back to the client's year when missing or 0.
                PalEtiApplikatorPalettenItem appI = appItem.Clone();
                if (appI.Belegjahr.GetValueOrDefault() == 0)
                    appI.Belegjahr = belnetor.Sage100.Integration.DateFunctions.ManJahr;

                // Save later calls this manager's Execute inside its transaction.
                PalettenManager palManager = new PalettenManager(man, new BehaviorConfig(), man.GetMitarbeiternummer(), null, "ApplicatorImport");

                // The original record's year is defaulted only when it carries a shipping unit
                // number, so without one GetPaletteStamm searches with year 0.
                if (appItem.Versandeinheit > 0 && appItem.Belegjahr.GetValueOrDefault() == 0)
                    appItem.Belegjahr = belnetor.Sage100.Integration.DateFunctions.ManJahr;

                PaletteItem paletteItem = palManager.GetPaletteStamm(appItem.Versandeinheit, appItem.Belegjahr.GetValueOrDefault());

                // An existing pallet is rejected unless the client setting allows updating it, and
                // even then once it has been scanned or reported as finished.
                if (paletteItem != null && !UpdateExistingPalette())
                {
                    throw new ArgumentException($"Versandeinheit {appItem.Versandeinheit} bereits vorhanden");
                }
                if (paletteItem != null && (paletteItem.IstVerarbeitet2Fertigmeldung || paletteItem.IstScanVerarbeitet))
                {
                    throw new ArgumentException($"Versandeinheit {appItem.Versandeinheit} bereits IstScanVerarbeitet oder IstVerarbeitet2Fertigmeldung");
                }
                if (paletteItem == null)
                    paletteItem = palManager.GetNewPalette(appI.Versandeinheit, appI.Belegjahr.GetValueOrDefault(), appI.MaschinenNr, 0);

                // The number is first tried as an article number; if that fails it is matched as
                // an EAN against the variant table and the article is loaded through that variant.
                // Example: an EAN matching a variant row yields that variant's article and skips
                // the AuspraegungID lookup below.
                ArtikelItem artikel = ArtikelData.Get(conn, trans, mandant, appI.Artikelnummer, true);
                ArtikelVariantItem auspraegung = null;
                if (artikel == null)
                {
                    auspraegung = conn.QueryWithUserFieldsFirstOrDefault<ArtikelVariantItem>("select * from ELBELORArtikelVarianten with (readuncommitted) where Mandant=@mandant and EANNummer=@ean", new { mandant, ean = appI.Artikelnummer }, trans);
                    if (auspraegung == null) { throw new ArgumentException(string.Format(Resources.ErrorInitArtikelOrEANNummerFailed, appItem.Artikelnummer)); }
                    artikel = ArtikelData.Get(conn, trans, mandant, auspraegung.Artikelnummer, true);
                }
                if (artikel == null) { throw new ArgumentException(string.Format(Resources.ErrorInitArtikelOrEANNummerFailed, appItem.Artikelnummer)); }

                // When the article was found directly, the variant is chosen by AuspraegungID
                // among the article's variants; no match throws.
                if (auspraegung == null)
                    auspraegung = artikel.Varianten.FirstOrDefault(e => e.AuspraegungID == appItem.AuspraegungID);
                if (auspraegung == null) { throw new ArgumentException($"Ausprägung {appItem.AuspraegungID} zu Artikel {appItem.Artikelnummer} nicht gefunden"); }

                PalettenEtikettenConfig cfg = artikel.ToPalettenConfig(auspraegung);

                // Batches and serial numbers are built before saving so that InitFreigabeStatus
                // below can use them; both take the pallet's shift.
                List<belnetor.Shared.Data.ChargeItem> chargen2Insert = InitChargen2Create(Mandant, artikel, auspraegung.AuspraegungID, appItem, paletteItem.SchichtID);// mit Hilfe von Artikel, Ausprägung, ChargenNr ChargenItem auffüllen)
                List<belnetor.Shared.Data.SeriennummerItem> seriennummern2Insert = InitSeriennummern2Create(Mandant, artikel, auspraegung.AuspraegungID, appItem, paletteItem.SchichtID);// mit Hilfe von Artikel, Ausprägung, SerienNr SeriennummerItem auffüllen
                // A new SSCC-96 RFID value is generated from the pallet ID on every import, also
                // when an existing pallet is updated.
                paletteItem.RFID = belnetor.RENROZO.Paletten.Data.RFID.GenerateSSCC96(conn, trans, mandant, paletteItem.PalID);

                paletteItem.LagerplatzID = appItem.PlatzID;
                paletteItem.Herstellungsdatum = appItem.Herstellungsdatum;
                paletteItem.ProdAuftragNr = appItem.ProdAuftragNr;
                paletteItem.MaschinenNr = appItem.MaschinenNr;
                paletteItem.IstAnbruchPalette = appItem.IstAnbruchPalette;
                appItem.UserDefinedFields.CopyTo(paletteItem.UserDefinedFields);

                // An existing pallet reuses its first position; a new pallet gets a position for
                // the article and variant with quantity 0. The next line reloads the position's
                // user-defined fields in both cases, before the record's values are copied in
                // further down.
                PalettePosItem posItem = paletteItem.Positionen.Count == 0 ? paletteItem.AddPosition(artikel, auspraegung.AuspraegungID, 0, UserDefinedFieldsProvider.GetUserDefinedFields(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), new PalettePosItem().UserDefinedFieldsClassName)) : paletteItem.Positionen[0];
                posItem.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), posItem.UserDefinedFieldsClassName);

                // The load carrier is first set from stored data; a carrier named in the record
                // replaces it and must exist as a normal type, otherwise an OfficeLineException
                // ends the import.
                PaletteLadungstraegerData.SetLadungstraeger(conn, trans, mandant, paletteItem);
                if (!string.IsNullOrWhiteSpace(appItem.Ladungstraeger))
                {
                    LadungstraegerItem ladungstraeger = LadungstraegerData.Get(conn, trans, mandant, appItem.Ladungstraeger, Ladungstraegertyp.Typ1_Normal) ??
                        throw new OfficeLineException($"Ladungsträger {appItem.Ladungstraeger} kann nicht gefunden werden.");

                    paletteItem.SetLadungstraeger(ladungstraeger);
                }

                // The quantity is derived from the record through a calculator bound to this
                // position; afterwards the pallet is recalculated and marked as not in stock.
                posItem.SetMenge(appItem.ToMengePositionItem(new PalMengenCalculator(posItem)));

                appItem.UserDefinedFields.CopyTo(posItem.UserDefinedFields);

                paletteItem.Calculate(true);
                paletteItem.IstInBestand = false;

                // When the machine's workstation is set for final scanning, the pallet gets its
                // production date as scan date and both processing flags are cleared;
                // USER_IgnoreVerarbeiten set to true instead marks both flags as done. Otherwise
                // the flags stay unchanged.
                if (ArbeitsplatzData.ArbeitsplatzFertigscannen(man, appI.MaschinenNr))
                {
                    bool ignoreVerarbeiten = false;
                    if (appItem.UserDefinedFields.Contains("USER_IgnoreVerarbeiten"))
                    {
                        ignoreVerarbeiten = appItem.UserDefinedFields["USER_IgnoreVerarbeiten"].GetValue<bool>().GetValueOrDefault();
                    }
                    if (!ignoreVerarbeiten)
                    {
                        paletteItem.GescanntDatum = paletteItem.Herstellungsdatum;
                        paletteItem.IstScanVerarbeitet = false;
                        paletteItem.IstVerarbeitet2Fertigmeldung = false;
                    }
                    else
                    {
                        paletteItem.IstScanVerarbeitet = true;
                        paletteItem.IstVerarbeitet2Fertigmeldung = true;
                    }
                }

                // Override Palette Hinweis UD-Field

                if (appItem.UserDefinedFields.Contains("USER_Hinweis"))
                {
                    paletteItem.Langtext = appItem.UserDefinedFields["USER_Hinweis"].GetString();
                }

                // Release status is set with the new batches and serial numbers, then Save writes
                // everything, and PaletteCreated fires only after the commit.
                PaletteDataFunctions.InitFreigabeStatus(conn, trans, mandant, string.Empty, paletteItem, chargen2Insert, seriennummern2Insert);
                Save(man, palManager, chargen2Insert, seriennummern2Insert);
                PaletteCreated?.Invoke(this, new PaletteCreatedEventArgs(man, palManager, paletteItem));
                return paletteItem;
            }
            catch (Exception)
            {
				throw;
            }
        }
        public virtual void PrintPrepare(Mandant man, string mitarbeiterNummer, PaletteItem pal, PalettenPrintManager palPrint, PalEtiApplikatorPalettenItem aplItem)
		{
			// The single pallet is queued and Execute runs with the employee number; the actual
			// print is a separate call to Print.
			palPrint.AddPaletten(man, new List<PaletteItem> { pal }, true);

			palPrint.Execute(man, mitarbeiterNummer);
		}
		public virtual void Print(Mandant man, PalettenPrintManager palPrint)
		{
				palPrint.Print(man, false);
		}

		private static void Save(Mandant man, PalettenManager palManager, List<belnetor.Shared.Data.ChargeItem> chargen2Insert, List<belnetor.Shared.Data.SeriennummerItem> seriennummern2Insert)
		{
			// The flag is true only between BeginTransaction and a successful commit, so the
			// finally block rolls back exactly when a step failed; exceptions are not caught here
			// and reach Execute.
			bool trans = false;
			try
			{
				man.MainDevice.GenericConnection.BeginTransaction();
				trans = true;
								
				// Batches and serial numbers are inserted before the manager writes the pallet,
				// all in one transaction, so a failure in any step undoes all three.
				belnetor.Shared.Data.ChargeData.Insert(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), chargen2Insert);
				belnetor.Shared.Data.SeriennummerData.Insert(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), seriennummern2Insert);
				palManager.Execute();

				man.MainDevice.GenericConnection.CommitTransaction();
				trans = false;
			}
			finally
			{
				if (trans)
					man.MainDevice.GenericConnection.RollbackTransaction();
			}
		}

		private static List<belnetor.Shared.Data.ChargeItem> InitChargen2Create(Mandant man, ArtikelItem artikel, int auspraegungId, PalEtiApplikatorPalettenItem appItem, int? schichtId)
		{
			List<belnetor.Shared.Data.ChargeItem> chargen2Insert = new List<belnetor.Shared.Data.ChargeItem>();


			// Only batches that do not yet exist for this article, variant and batch number are
			// created; existing ones are neither changed nor returned. Cost centre and cost unit
			// come from the production order when its value is not blank, else from the article.
			foreach (PalEtiApplicatorPalChargeItem cipi in appItem.Chargen)
			{
				belnetor.RENROZO.Chargen.ChargeItem ci = belnetor.RENROZO.Chargen.ChargeData.Get(man.MainDevice.RealConnection(), man.Id, artikel.Artikelnummer, auspraegungId, cipi.Charge, man.MainDevice.RealTransaction());
				if (ci == null)
				{
					PpsFaBelegeItem faBelItem = FertigungsAuftragProvider.GetFaBelegItem(man, appItem.ProdAuftragNr);
					ci = new belnetor.RENROZO.Chargen.ChargeItem();
					ci.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), ci.UserDefinedFieldsClassName);
					ci.Mandant = man.Id;
					ci.Charge = cipi.Charge;
					ci.Verfallsdatum = cipi.Verfallsdatum;
					ci.MaschinenNr = appItem.MaschinenNr;
					ci.FaBelId = appItem.ProdAuftragNr;
					ci.Kostenstelle = ((faBelItem != null && !string.IsNullOrWhiteSpace(faBelItem.KostenstelleValue))) ? faBelItem.KostenstelleValue : artikel.Kostenstelle;
					ci.Kostentraeger = ((faBelItem != null && !string.IsNullOrWhiteSpace(faBelItem.KostentraegerValue)) ? faBelItem.KostentraegerValue : artikel.Kostentraeger);
					ci.SchichtID = schichtId;
					ci.Artikel = appItem.Artikelnummer;
					ci.AuspraegungId = appItem.AuspraegungID;
					ci.Langtext = ".";
					appItem.UserDefinedFields.CopyTo(ci.UserDefinedFields); // Artikelübergreifende Felder
					// Batch-level fields are copied after the record-wide ones, so they are
					// applied last.
					cipi.UserDefinedFields.CopyTo(ci.UserDefinedFields);

					belnetor.RENROZO.Chargen.FreigabeFunctions.InitFreigabeStatus(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, artikel, ci);
					chargen2Insert.Add(ci);
				}
			}

			return chargen2Insert;
		}

		private static List<belnetor.Shared.Data.SeriennummerItem> InitSeriennummern2Create(Mandant man, ArtikelItem artikel, int auspraegungId, PalEtiApplikatorPalettenItem appItem, int? schichtId)
		{
			List<belnetor.Shared.Data.SeriennummerItem> seriennummern2Insert = new List<belnetor.Shared.Data.SeriennummerItem>();

			// Works like InitChargen2Create for serial numbers: only unknown numbers are created,
			// with the same cost fallback, and no expiry date is set.
			foreach (PalEtiApplicatorPalSerienNrItem pisni in appItem.SerienNrn)
			{
				belnetor.RENROZO.Seriennummern.SeriennummerItem sni = belnetor.RENROZO.Seriennummern.SeriennummerData.Get(man.MainDevice.RealConnection(), man.Id, artikel.Artikelnummer, auspraegungId, pisni.SerienNr, man.MainDevice.RealTransaction());

				if (sni == null)
				{
					PpsFaBelegeItem faBelItem = FertigungsAuftragProvider.GetFaBelegItem(man, appItem.ProdAuftragNr);

					sni = new belnetor.RENROZO.Seriennummern.SeriennummerItem();
					sni.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), sni.UserDefinedFieldsClassName);
					sni.Mandant = man.Id;
					sni.MaschinenNr = appItem.MaschinenNr;
					sni.FaBelId = appItem.ProdAuftragNr;
					sni.Kostenstelle = ((faBelItem != null && !string.IsNullOrWhiteSpace(faBelItem.KostenstelleValue))) ? faBelItem.KostenstelleValue : artikel.Kostenstelle;
					sni.Kostentraeger = ((faBelItem != null && !string.IsNullOrWhiteSpace(faBelItem.KostentraegerValue)) ? faBelItem.KostentraegerValue : artikel.Kostentraeger);
					sni.SchichtID = schichtId;
					sni.Artikelnummer = appItem.Artikelnummer;
					sni.AuspraegungId = appItem.AuspraegungID;
					sni.Langtext = ".";
					appItem.UserDefinedFields.CopyTo(sni.UserDefinedFields);
					pisni.UserDefinedFields.CopyTo(sni.UserDefinedFields);

					belnetor.RENROZO.Seriennummern.FreigabeFunctions.InitFreigabeStatus(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, artikel, sni);
					seriennummern2Insert.Add(sni);
				}
			}

			return seriennummern2Insert;
		}


		/// <summary>
		/// Erzeugt Semaphore, Abbruch falls das fehlschlägt;
		/// </summary>
		public virtual Semaphore AquireSemaphore()
		{
			// With NoWait a taken lock yields a failed semaphore instead of blocking, which
			// becomes an OfficeLineException here; the returned semaphore stays held until the
			// caller disposes it.
			Semaphore sema = Mandant.MultiUserServiceMain.AquireSemaphore(SemaNameApplicatorImport, "", SemaphoreLockMode.NoWait);
			if (sema.Failed)
				throw new OfficeLineException("Semaphore failed Palettenimport vom Applikator");
			return sema;
		}
		public override void Prepare()
		{
		}
	}
}
