/*
 * Static helpers for production orders. Small read-uncommitted queries answer whether an order is
 * printed, finished or external manufacturing, and thin wrappers fetch the header and position
 * entities. Get, Create and Save drive the Beleg engine object: Create fills a new Beleg from the
 * article's resource list and creates it, and Save can then recalculate, schedule, save and load
 * capacity on it. GetByVorPosIdEinkauf finds the order of a purchase proposal position through the
 * demand-originator table and then loads it with Get. RefreshIstInGesamtFM writes the summed
 * type-6 feedback quantity into a user field of the order header.
 */
namespace belnetor.Sage100.Integration.Pps
{
	using Renlarex.OfficeLine.Engine;
	using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
	using Renlarex.OfficeLine.Pps.Ressourcenliste;
	using System;



	using Renlarex.OfficeLine.Data;
    using Renlarex.OfficeLine.Data.Entities.Main;
	using Logging;
	using belnetor.Sage100.Integration.Data;
	using Renlarex.OfficeLine.Pps.Kapazitaetsplanung;

	public static class FertigungsAuftragProvider
	{
		/// <summary>
		/// Reads the IstGedruckt flag of the order header for this client and document id; with the
		/// read uncommitted hint the value may reflect changes of other transactions that are not
		/// yet committed.
		/// </summary>
		public static bool AuftragGedruckt(Mandant man, int belId)
		{
			string sqlComm = "select IstGedruckt from ELBELORPpsFaBelege with (readuncommitted) where Mandant = @Mandant and BelId = @BelId";

			bool val = man.MainDevice.ExecuteScalar<bool>(sqlComm, new { Mandant = man.Id, BelId = belId });

			return val;
		}

		public static bool AuftragBeendet(Mandant man, int belId)
		{
			string sqlComm = "select IstBeendet from ELBELORPpsFaBelege with (readuncommitted) where Mandant = @Mandant and BelId = @BelId";

			bool val = man.MainDevice.ExecuteScalar<bool>(sqlComm, new { Mandant = man.Id, BelId = belId });

			return val;
		}

		public static bool IsFremdFertigung(Mandant man, int belId)
		{
			string sqlComm = "select Fertigungsart from ELBELORPpsFaBelege with (readuncommitted) where Mandant = @Mandant and BelId = @BelId";

			string val = man.MainDevice.ExecuteScalar<string>(sqlComm, new { Mandant = man.Id, BelId = belId });	//Col 'Fertigungsart' is a char(2)

			// Only the exact two-character code "FF" counts as external manufacturing, and any
			// other value, including null, gives false.
			return val == "FF";
		}

		public static PpsFaBelegeItem GetFaBelegItem(Mandant man, int belId)
		{
			return man.MainDevice.Entities.PpsFaBelege.GetItem(belId, man.Id);
		}

		public static PpsFaBelegePositionenItem GetFaBelegPositionItem(Mandant man, int belId, int belPosId)
		{
			// The entity lookup takes its keys as position id, document id, client id, which is
			// not the order of this method's parameters.
			return man.MainDevice.Entities.PpsFaBelegePositionen.GetItem(belPosId, belId, man.Id);
		}

		public static Beleg Get(Mandant man, int belId)
		{
			// Loads the order without sub-assemblies.
			return Get(man, belId, false);
		}

		public static Beleg Get(Mandant man, int belId, bool mitUnterbaugruppen)
		{
			// A non-positive id returns null without a database call, but a positive id that fails
			// to load throws with the engine's error summary, so callers see both outcomes.
			if (belId <= 0)
				return null;

			var ret = new Beleg(man);

			if (!ret.Load(belId, mitUnterbaugruppen))
				throw new Renlarex.OfficeLine.Shared.OfficeLineException($"FaBeleg {belId} Load failed: {ret.Errors.GetDescriptionSummary()}");

			return ret;
		}

		public static Beleg GetByVorPosIdEinkauf(Mandant man, int vorPosId)
		{
			if (vorPosId <= 0)
				return null;

			var sql = "select BelId from ELBELORPpsFaBelegeBedarfVerursacher with (readuncommitted) where Mandant = @Mandant and ReferenzID = @ReferenzHandle and Verursachertyp = @VerTyp and RueckmeldungId = 0";	//RueckmeldungId = 0: die Emp-Ausgangsmenge "verursacht" Bedarf in BelPos 10, RM-Id 0. Dieser vorhandene Bedarf führt über das Retro nicht zum Rücksetzen der Bestellvorschlagsposition.

			int faBelId = man.MainDevice.ExecuteScalar<int>(sql, new { 
				Mandant = man.Id, 
				ReferenzHandle = vorPosId, 
				VerTyp = (int)Renlarex.OfficeLine.Wawi.Tools.DispositionBedarfsverursacher.Einkauf 
				 });
			// A result of zero or below means no order is linked to the position, so null is
			// returned instead of calling Get.
			if (faBelId <= 0)
				return null;

			return Get(man, faBelId);
		}

		public static Beleg Create(Mandant man, string artikel, int auspraegungId, string variante, bool createSub)
		{
			// Passes a null account, so the variant lookup runs without one.
			return Create(man, artikel, auspraegungId, null, variante, createSub);
		}

		public static Beleg Create(Mandant man, string artikel, int auspraegungId, string kto, string variante, bool createSub)
		{
			if (man == null)
				throw new ArgumentNullException("man");

			if (string.IsNullOrWhiteSpace(artikel))
				throw new ArgumentNullException("artikel");


			// The steps run in order: the Beleg is initialized first, an empty variant is looked
			// up through PpsRessourcenProvider, and the resource list must open before its data is
			// copied into the header, otherwise the method throws.
			var belObj = new Beleg(man);

			belObj.Initialize();

			if (string.IsNullOrWhiteSpace(variante))
				variante = PpsRessourcenProvider.GetPpsRessourcenKopfVariante1(man, artikel, auspraegungId, kto, null);

			var rklObj = new RessourcenKopf();
			if (!rklObj.Init(man, artikel, variante, auspraegungId))
				throw new Renlarex.OfficeLine.Shared.OfficeLineException("Ressourcenliste für Artikel '" + artikel + "' öffnen fehlgeschlagen.");

			belObj.Belegjahr = DateFunctions.ManJahr;

			belObj.Artikelnummer = rklObj.Artikelnummer;
			belObj.Variante = rklObj.Variante;
			belObj.AuspraegungsHandle = auspraegungId;

			belObj.Bezeichnung1 = rklObj.Bezeichnung1;
			belObj.Bezeichnung2 = rklObj.Bezeichnung2;
			belObj.Matchcode = rklObj.Matchcode;
			belObj.DimensionsText = rklObj.DimensionsText;
			belObj.Zeichnungsnummer = rklObj.ZeichnungsNummer;

			// The start date is now, scheduling is set to backward, and the target and production
			// quantities start at zero, which leaves the quantities for the caller to set.
			belObj.SollStarttermin = DateTime.Now;
			belObj.TerminierungsArt = 1;		//1=Rückwärts-Terminierung
			belObj.Sollmenge = decimal.Zero;
			belObj.Fertigungsmenge = belObj.Sollmenge;
			belObj.LossgroessenBeachten = false;

			// createSub is handed to the engine's Create, and a failure throws with the collected
			// error summary.
			if (!belObj.Create(createSub, true))
				throw new Renlarex.OfficeLine.Shared.OfficeLineException(belObj.Errors.GetDescriptionSummary());

			return belObj;
		}

		public static bool Save(Beleg beleg, bool recalc, bool terminieren, bool mitUnterbaugruppen, bool einlasten)
		{
			// A null document returns false. Otherwise the result depends only on whether Errors
			// is empty after all steps, not on the return values of the engine calls.
			if (beleg == null)
				return false;

			if (recalc)
				beleg.Recalc(mitUnterbaugruppen);

			if (terminieren)
				beleg.Terminieren();
			
			beleg.Save(mitUnterbaugruppen);

			// Loading capacity changes the document after the first save, so a second save is
			// needed to store that result.
			if(einlasten)
			{
				beleg.Einlasten(mitUnterbaugruppen);
				beleg.Save(mitUnterbaugruppen);
			}

			return beleg.Errors.Count == 0;
		}

		public static void RefreshIstInGesamtFM(Mandant man, Beleg beleg)
		{
			// Without the USER_IstMengeGesamtFM user field the method does nothing, so the update
			// below is never run against a header that lacks that column.
			if (!beleg.UserDefinedFields.Contains("USER_IstMengeGesamtFM"))
				return;

			string sqlComm = "select sum(r.Menge) from ELBELORPpsRueckmeldungen r with (readuncommitted) where r.Mandant = @Mandant and r.BelID = @BelId and r.Typ = 6";

			var ret = man.MainDevice.ExecuteScalar<decimal>(sqlComm, new {
				Mandant = man.Id,
				BelId = beleg.BelegHandle
			});

			// The sum is written directly to the header table. The in-memory beleg is not updated
			// here.
			string sqlUp = "update ELBELORPpsFaBelege set USER_IstMengeGesamtFM = @IstMenge where Mandant = @Mandant and BelId = @BelId";
			man.MainDevice.Execute(sqlUp, new
			{
				Mandant = man.Id,
				BelId = beleg.BelegHandle,
				IstMenge = ret
			});
		}
	}
}
