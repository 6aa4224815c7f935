/*
 * Decides whether a document position that requires batches needs a batch selection page, and then
 * either fills the batch list of the position's reference automatically or shows the page and
 * waits for its result. RequestChargen is the entry point. It loads the batch stock through
 * GetChargenBestand4MdeBelegPosition when the caller passes none, then asks ShowCharge for a
 * reply. Depending on that reply, it returns the reference with its batches cleared, assigns
 * batches by expiry date after validating them, or builds a ChargeBestandViewModel. For the view
 * model it splits the stock with SplitSollChargen and awaits the view model's ClosedTask.
 * GetChargenBestand4MdeBelegPosition reads the stock from the pallet position or from the stock
 * data provider, and adds quantities already booked in the document and the target batches. It can
 * add an empty reference to the position when none exists.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Views;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Builders
{
	/// <summary>
	/// Has no fields, so every call gets all of its context through parameters.
	/// </summary>
	public class ChargenHelper
	{
		/// <summary>
		/// Result of ShowCharge as RequestChargen uses it: No clears the batches, the two NoAndSet
		/// values assign batches without a page, Yes shows the page, and YesAndLetCreateNew shows
		/// it with ShowNewCharge enabled.
		/// </summary>
		private enum ShowChargeReply
		{
			No = 0,
			NoAndSet = 1,
			NoAndSetIfValidated = 2,
			Yes = 3,
			YesAndLetCreateNew = 4
		}

		/// <summary>
		/// Rules are checked top to bottom and the first match wins. Outgoing and neutral document
		/// types (Bestandswirkung &lt;= 0) are handled in the first block, incoming ones (== 1) in
		/// the second, and anything unmatched falls through to No. First() requires at least one
		/// reference on the position.
		/// </summary>
		private ShowChargeReply ShowCharge(MdeBelegBuilderBase mdeBuilder, MdeBelegPosition mdePos, decimal mengeBasis, List<ChargeBestandItem> chargenBestaende)
		{
			// im Beleg: Chargenpflicht == 0 => keine Chargenpflicht
			if (mdePos.Chargenpflicht == 0)
				return ShowChargeReply.No;

			// Belegart: modus = 2 => Referenzmodus 1:1 Chargen
			if (mdeBuilder.MdeBelegart.ChargenpflichtModus == 2)
				return mdeBuilder.MdeBelegart.Bestandswirkung <= 0 ? ShowChargeReply.Yes : ShowChargeReply.YesAndLetCreateNew;

			// im Beleg: Referenz vorhanden => mindestens eine Charge, evtl. Liste ignorieren
			if (mdePos.Referenzen.First().Chargen.Count > 0)
				return ShowChargeReply.Yes;

			// When a pallet position is set, the stock list holds the batches on that pallet
			// instead of warehouse stock.
			var palPos = mdePos.PalettenPosItem;

			if (mdeBuilder.MdeBelegart.Bestandswirkung <= 0)
			{
				// Assigns the scanned batch without asking when the preset Menge of its stock
				// entries, compared case-insensitively, adds up exactly to mengeBasis. For
				// example, two entries for the scanned batch with Menge 3 and 2 and a mengeBasis
				// of 5 give NoAndSet.
				if (palPos == null
					&& mdePos.Referenzen.First().Chargen.Count == 0
					&& mdePos.InitialBarcodeResult != null && mdePos.InitialBarcodeResult.ContainsKey("Chargenummer")
					&& chargenBestaende.Where(a => a.Charge.ToLower() == mdePos.InitialBarcodeResult["Chargenummer"].ToLower()).Sum(a => a.Menge) == mengeBasis)
				{
					return ShowChargeReply.NoAndSet;
				}

				// ChargenpflichtModus == 3 (Bestandsvorschlag)
				if (mdeBuilder.MdeBelegart.ChargenpflichtModus == 3 && chargenBestaende.Sum(a => a.Bestand) >= mengeBasis)
					return ShowChargeReply.NoAndSetIfValidated;

				// im Artikel ist Chargenpflicht true/false => immer nach Charge fragen oder nie fragen
				if (palPos == null && mdePos.Chargenpflicht == 0) return ShowChargeReply.No;
				// For sales documents (IstVKBeleg == -1) with batch obligation 1, the page with
				// batch creation appears only when Bestandswirkung is exactly -1; otherwise no
				// batch is requested.
				if (palPos == null && mdePos.Chargenpflicht == 1 && mdeBuilder.MdeBelegart.IstVKBeleg == -1) return mdeBuilder.MdeBelegart.Bestandswirkung == -1 ? ShowChargeReply.YesAndLetCreateNew : ShowChargeReply.No;
				if (palPos == null && mdePos.Chargenpflicht == 1 && mdeBuilder.MdeBelegart.IstVKBeleg != -1) return ShowChargeReply.No;

				// This block reads the obligation from the article, not from the position, unlike
				// the check for incoming documents.
				if (palPos == null && mdePos.ArtikelItem.Chargenpflicht == 3)
				{
					// With exactly one stock batch, that batch is set unless a scanned batch
					// number differs from it.
					if (chargenBestaende.Count == 1)
					{
						// The Any over "!=" is true as soon as any entry carries another number
						// than the scanned one.
						if (mdePos.InitialBarcodeResult != null && mdePos.InitialBarcodeResult.ContainsKey("Chargenummer")
							&& chargenBestaende.Any(c => c.Charge.ToLower() != mdePos.InitialBarcodeResult["Chargenummer"].ToLower()))
							return ShowChargeReply.Yes;

						return ShowChargeReply.NoAndSet;
					}

					// With several batches, the page appears when their total Bestand differs from
					// mengeBasis. For example, stocks 4 and 3 with mengeBasis 5 give 7 != 5 and so
					// Yes, while mengeBasis 7 lets all batches be set.
					if (chargenBestaende.Count > 1 && chargenBestaende.Sum(a => a.Bestand) != mengeBasis) return ShowChargeReply.Yes;

					if (chargenBestaende.Count > 1 && chargenBestaende.Sum(a => a.Bestand) == mengeBasis)
					{
						// With several entries, a scanned batch leads to the page whenever at
						// least one entry has a different number.
						if (mdePos.InitialBarcodeResult != null && mdePos.InitialBarcodeResult.ContainsKey("Chargenummer")
							&& chargenBestaende.Any(c => c.Charge.ToLower() != mdePos.InitialBarcodeResult["Chargenummer"].ToLower()))
							return ShowChargeReply.Yes;

						return ShowChargeReply.NoAndSet;
					}

					// An empty stock while offline leads to the page. When online, control falls
					// through the later checks and ends at No.
					if (chargenBestaende.Count == 0 && !mdeBuilder._settingsService.Online)
						return mdeBuilder.MdeBelegart.Bestandswirkung <= 0 ? ShowChargeReply.Yes : ShowChargeReply.YesAndLetCreateNew;
				}

				// im palPos ist eine evtl. Charge vorhanden
				if (palPos != null && chargenBestaende.Count == 1) return ShowChargeReply.NoAndSet;
				if (palPos != null && chargenBestaende.Count > 1 && chargenBestaende.Sum(a => a.Bestand) != mengeBasis) return ShowChargeReply.Yes;
				if (palPos != null && chargenBestaende.Count > 1 && chargenBestaende.Sum(a => a.Bestand) == mengeBasis) return ShowChargeReply.NoAndSet;
			}

			// Incoming document types; any other Bestandswirkung value above 0 ends at No.
			if (mdeBuilder.MdeBelegart.Bestandswirkung == 1)
			{
				// Stock-proposal mode with any stock present assigns batches automatically, but
				// only those that pass validation.
				if (mdeBuilder.MdeBelegart.ChargenpflichtModus == 3 && chargenBestaende.Count > 0) return ShowChargeReply.NoAndSetIfValidated;

				// im Artikel ist Chargenpflicht true/false => immer nach Charge fragen oder nie fragen
				if (palPos == null && mdePos.Chargenpflicht == 0) return ShowChargeReply.No;

				// A user-defined article field equal to -1 switches on manual entry, and the first
				// such field found opens the page with batch creation.
				if (palPos == null && mdePos.Chargenpflicht == 1)
				{

					// im Artikelstamm ist USER_ChargennummerManuelleEingabe gesetzt
					if (mdePos.ArtikelItem.UserDefinedFields.Contains("USER_ChargennummerManuelleEingabe")
						&& mdePos.ArtikelItem.UserDefinedFields["USER_ChargennummerManuelleEingabe"].GetValue<short>() == -1) return ShowChargeReply.YesAndLetCreateNew;

					// im Artikelstamm ist USER_MHDManuelleEingabe gesetzt
					if (mdePos.ArtikelItem.UserDefinedFields.Contains("USER_MHDManuelleEingabe")
						&& mdePos.ArtikelItem.UserDefinedFields["USER_MHDManuelleEingabe"].GetValue<short>() == -1) return ShowChargeReply.YesAndLetCreateNew;

					// im Artikelstamm ist USER_IstExterneChargeNotwendig gesetzt
					if (mdePos.ArtikelItem.UserDefinedFields.Contains("USER_IstExterneChargeNotwendig")
						&& mdePos.ArtikelItem.UserDefinedFields["USER_IstExterneChargeNotwendig"].GetValue<short>() == -1) return ShowChargeReply.YesAndLetCreateNew;

					return ShowChargeReply.No;
				}

				if (palPos == null && mdePos.Chargenpflicht == 3) return ShowChargeReply.YesAndLetCreateNew;

				// im palPos ist eine evtl. Charge vorhanden
				if (palPos != null)
				{
					// MengenVorschlagModus is used as a flag set. With DontSuggestSameCharge set,
					// the page with creation appears in place of any automatic assignment from the
					// pallet.
					var BVO_Freigabestatus = (MengeVorschlagMode)mdeBuilder.MdeBelegart.MengenVorschlagModus;
					if (chargenBestaende.Count == 1 && BVO_Freigabestatus.HasFlag(MengeVorschlagMode.DontSuggestSameCharge)) return ShowChargeReply.YesAndLetCreateNew;
					if (chargenBestaende.Count == 1 && BVO_Freigabestatus.HasFlag(MengeVorschlagMode.DontSuggestSameCharge) == false) return ShowChargeReply.NoAndSet;
					if (chargenBestaende.Count > 1 && chargenBestaende.Sum(a => a.Bestand) != mengeBasis) return ShowChargeReply.YesAndLetCreateNew;
					if (chargenBestaende.Count > 1 && chargenBestaende.Sum(a => a.Bestand) == mengeBasis && BVO_Freigabestatus.HasFlag(MengeVorschlagMode.DontSuggestSameCharge)) return ShowChargeReply.YesAndLetCreateNew;
					if (chargenBestaende.Count > 1 && chargenBestaende.Sum(a => a.Bestand) == mengeBasis && BVO_Freigabestatus.HasFlag(MengeVorschlagMode.DontSuggestSameCharge) == false) return ShowChargeReply.NoAndSet;
				}
			}

			return ShowChargeReply.No;
		}

		/// <summary>
		/// Returns null when the document type or position has no batch obligation, or when a
		/// blocking validation fails. Otherwise it returns the cloned reference or the page's
		/// result. userInput is passed on to the collie helper and the page, and is also parsed for
		/// a batch filter.
		/// </summary>
		public async Task<MdeBelegPositionReferenz> RequestChargen(INavigation nav, MdeBelegBuilderBase mdeBuilder, MdeBelegPosition mdePos, decimal mengeBasis, List<ChargeBestandItem> chargenBestaende, ReservierungHepler reservierungHelper, string userInput = null)
		{
			if (mdeBuilder.MdeBelegart.ChargenpflichtModus == 0)
				return null;

			if (mdePos.Chargenpflicht == 0)
				return null;


			// Callers may pass null to have the stock loaded here.
			if (chargenBestaende == null)
				chargenBestaende = await GetChargenBestand4MdeBelegPosition(mdeBuilder, mdePos, mengeBasis);

			// Works on the object returned by Clone of the first reference, with Parent pointed
			// back at the position.
			var posRef = mdePos.Referenzen[0];
			posRef = posRef.Clone();
			posRef.Parent = mdePos;

			var showCharge = ShowCharge(mdeBuilder, mdePos, mengeBasis, chargenBestaende);
			if (showCharge == ShowChargeReply.No)
			{
				posRef.Chargen.Clear();
				return posRef;
			}

			// Running total of the quantity assigned automatically, compared against mengeBasis to
			// end the loop.
			var erfasst = 0.0M;
			// When the automatic assignment does not reach exactly mengeBasis, execution continues
			// to the selection page below.
			if (showCharge == ShowChargeReply.NoAndSet || showCharge == ShowChargeReply.NoAndSetIfValidated)
			{
				posRef.Chargen.Clear();

				// Entries with a preset Menge take priority. The list is ordered by earliest
				// expiry, so outgoing stock is used oldest first.
				var chargenEnumerator = chargenBestaende.Any(a => (a.Menge ?? 0) > 0) ? chargenBestaende.Where(a => (a.Menge ?? 0) > 0).OrderBy(a => a.Verfallsdatum) : chargenBestaende.OrderBy(a => a.Verfallsdatum);

                var chargen = new List<PalettenPosChargenItem>();
				// Batches already on the reference's pallet limit both the choice and the
				// per-batch quantity.
				if (posRef.Paletten.Any()) chargen.AddRange(posRef.Paletten[0].PalettePosItem.Chargen.Select(a => a));

				// Incoming documents reverse the order to latest expiry first.
				if (mdeBuilder.MdeBelegart.Bestandswirkung == 1) chargenEnumerator = chargenEnumerator.OrderByDescending(a => a.Verfallsdatum);

				foreach (var cb in chargenEnumerator) {
					// palPos bereits belegt und Charge nicht enthalten => in nächste Palette schauen
					if (mdeBuilder.MdeBelegart.Bestandswirkung == 1 && chargen.Any() && chargen.Any(c => c.Charge == cb.Charge) == false)
						continue;

					// Uses the pallet quantity of this batch and falls back to mengeBasis when
					// none is found or it is not positive.
					var mengeCharge = 0.0M;
					if (chargen.Any(c => c.Charge == cb.Charge))
						mengeCharge = chargen.Where(c => c.Charge == cb.Charge).First().Menge ?? 0;

					if (mengeCharge <= 0)
						mengeCharge = mengeBasis;

					// In the validated mode a failing check only skips the batch. In the other
					// mode each check uses Validate, and any failure makes the whole method return
					// null.
					if (showCharge == ShowChargeReply.NoAndSetIfValidated) {
                        // Chargen

                        var result = await mdeBuilder.Validator.ValidateSilent(new Tuple<ArtikelItem, ChargeBestandItem>(mdePos.ArtikelItem, cb));

						if (result.Any()) continue;

                        // Chargen AP

                        result = await mdeBuilder.Validator.ValidateSilent(new Tuple<MdeBelegPosition, ChargeBestandItem>(mdePos, cb));

						if (result.Any()) continue;

                        // Chargen MENGE

                        result = await mdeBuilder.Validator.ValidateSilent(new Tuple<MdeBelegPosition, ChargeBestandItem, decimal>(mdePos, cb, Math.Min(cb.Bestand, mengeCharge)));

						if (result.Any()) continue;
                    }
                    else
                    {
                        // Chargen

                        if (!await mdeBuilder.Validator.Validate(new Tuple<ArtikelItem, ChargeBestandItem>(mdePos.ArtikelItem, cb))) return null;

                        // Chargen AP

                        if (!await mdeBuilder.Validator.Validate(new Tuple<MdeBelegPosition, ChargeBestandItem>(mdePos, cb))) return null;

                        // Chargen MENGE

                        if (!await mdeBuilder.Validator.Validate(new Tuple<MdeBelegPosition, ChargeBestandItem, decimal>(mdePos, cb, Math.Min(cb.Bestand, mengeCharge)))) return null;
                    }

                    // Incoming documents assign the full mengeBasis to a batch, while others take
                    // at most the remaining quantity. For example, with mengeBasis 10 and batches
                    // of Bestand 6 and 8, the first gets 6, the second min(8, 4) = 4, and the loop
                    // stops at 10.
                    var menge = mdeBuilder.MdeBelegart.Bestandswirkung == 1 ? mengeBasis : Math.Min(cb.Bestand, mengeBasis - erfasst);

					var posRefCh = new MdeBelegPositionReferenzCh { Charge = cb.Charge, Menge = menge };
					// A preset Menge overrides the computed amount, so erfasst can exceed
					// mengeBasis; the loop ends on the first total that reaches it.
					if (cb.Menge > 0) posRefCh.Menge = cb.Menge.Value;

					erfasst += posRefCh.Menge.Value;
					posRef.Chargen.Add(posRefCh);

					// Each assigned batch may get its analyses requested before the next one is
					// considered.
					var analysen = await new ChargenAnalysenHelper().RequestChargenAnalysen(nav, mdeBuilder, mdePos, posRefCh, false);

					posRefCh.Analysen = analysen?.ToList();

					if (erfasst >= mengeBasis) break;

                }

                // Collies

                if (ColliHelper.IsColliErfassung(mdeBuilder, mdePos))
				{
                    // The foreach reads the Chargen list of the reference held when the loop
                    // starts, even if posRef is replaced inside it.
                    var colliesHelper = new ColliHelper(nav, mdeBuilder, mdePos, posRef, chargenBestaende);
					foreach (var charge in posRef.Chargen)
					{
						var resultPosRef = await colliesHelper.RequestColliesWithChargeSerienNr(userInput, charge.Charge, null);
						if (resultPosRef != null)
						{
							// A result from the collie helper replaces the reference that is
							// returned or checked afterwards.
							posRef = resultPosRef;
							// zweiten Aufruf ohne UserInput verhindern
							userInput = null;
						}
					}
				}

				// ohne Eingabeaufforderung: die angeforderte Menge wurde vollständig über Chargen erfasst
				if (posRef.Chargen.Sum(a => a.Menge) == mengeBasis) return posRef;
			}

			// Reached for Yes, YesAndLetCreateNew and an incomplete automatic assignment, but
			// creating new batches is enabled only for YesAndLetCreateNew.
			var vm = new ChargeBestandViewModel(nav, mdePos.ArtikelItem, mdePos.ArtikelVariantItem, mdePos.LagerPlatzID, mengeBasis, mdeBuilder, mdePos, reservierungHelper, userInput)
			{
				ShowNewCharge = showCharge == ShowChargeReply.YesAndLetCreateNew
			};
			// Target batches are handed to the view model apart from the other stock.
			var bestaende = SplitSollChargen(mdeBuilder.MdeBelegart, mdePos, chargenBestaende);
			vm.SetChargen(bestaende.Item1, bestaende.Item2);
			var chargenPage = new ChargenPage(vm);

			// The page is pushed first, so the filter below is applied to a view model that is
			// already on screen.
			await nav.PushAsync(chargenPage);

			// Charge aus der Benutzereingabe als Filter setzen
			if (!String.IsNullOrWhiteSpace(userInput))
			{
				BarCodeResult barcodBarCodeResult = null;
				try
				{
					// The barcode layout comes from a property of the document type. A parser
					// error leaves the input unused, and any other exception is rethrown.
					barcodBarCodeResult = BarCodeParser.Parse(userInput, mdeBuilder.MdeBelegart.GetProperty<string>(10103));
				}
				catch (BarCodeParserException)
				{
					// nicht zur Anzeige bringen
				}
				catch (Exception)
				{
					throw;
				}

				if (barcodBarCodeResult != null && barcodBarCodeResult.ContainsKey("Chargenummer"))
				{
					// The scanned batch number becomes the list filter and is then added through
					// the page's add command.
					vm.ChargeFilter = barcodBarCodeResult["Chargenummer"];
					vm.AddChargeCommand.Execute(null);
				}
			}

			// Completes only when the page closes its view model, with the reference it produced.
			return (MdeBelegPositionReferenz)await vm.ClosedTask;
		}

		/// <summary>
		/// das Verladeverfahren braucht die Sollchargen für die Chargenauswahl nicht mehr
		/// die Sollchargen könnten im Bestand für Verwirrung sorgen => Bestand um Sollchargen bereinigen
		/// </summary>
		/// <param name="belegart"></param>
		/// <param name="mdepos"></param>
		/// <param name="chargenBestaende"></param>
		/// <returns>Tuple.Item1 übrige Chargenbestände; Tuple.Item2 Sollchargenbestände</returns>
		private Tuple<List<ChargeBestandItem>, List<ChargeBestandItem>> SplitSollChargen(MdeBelegartenItem belegart, MdeBelegPosition mdepos, List<ChargeBestandItem> chargenBestaende)
		{
			// Without target-batch mode, or when the target position has no batches, all stock is
			// returned and Item2 is null.
			if (belegart.SollChargenModus == 0)
				return new Tuple<List<ChargeBestandItem>, List<ChargeBestandItem>>(chargenBestaende, null);

			if (mdepos.SollBelegPosition == null || mdepos.SollBelegPosition.Referenzen.SelectMany(c => c.Chargen).Any() == false)
				return new Tuple<List<ChargeBestandItem>, List<ChargeBestandItem>>(chargenBestaende, null);

			var sollChargen = mdepos.SollBelegPosition.Referenzen.SelectMany(c => c.Chargen).ToList();
			var sollBestaende = chargenBestaende.Where(a => sollChargen.Exists(c => c.Charge.ToLower() == a.Charge.ToLower())).ToList();
			// RemoveAll changes the passed list in place, so the caller's list and Item1 are the
			// same instance without the target batches. For example, stock A, B, C with target
			// batch b gives Item2 [B] and Item1 [A, C].
			chargenBestaende.RemoveAll(a => sollBestaende.Exists(c => c.Charge.ToLower() == a.Charge.ToLower()));

			return new Tuple<List<ChargeBestandItem>, List<ChargeBestandItem>>(chargenBestaende, sollBestaende);
		}

		/// <summary>
		/// Returns null without batch obligation. With obligation 1 and no pallet, it starts from
		/// an empty list that only the document and target batches below fill.
		/// </summary>
		public async Task<List<ChargeBestandItem>> GetChargenBestand4MdeBelegPosition(MdeBelegBuilderBase mdeBuilder, MdeBelegPosition mdePos, decimal mengeBasis)
		{
			if (mdeBuilder.MdeBelegart.ChargenpflichtModus == 0)
				return null;

			if (mdePos.Chargenpflicht.GetValueOrDefault() == 0)
				return null;

			var posRef = mdePos.Referenzen.FirstOrDefault();

			if (posRef == null)
			{
				// Adds an empty reference to the position, so later calls and ShowCharge find one.
				posRef = new MdeBelegPositionReferenz { Parent = mdePos };
				mdePos.Referenzen.Add(posRef);
			}

			PalettenPosItem palPos = null;
			if (posRef.Paletten.Any()) palPos = posRef.Paletten[0].PalettePosItem;

			List<ChargeBestandItem> chargen = null;
			if (mdePos.Chargenpflicht == 1 && palPos == null)
				chargen = new List<ChargeBestandItem>();

			// Outgoing documents read stock at the position's storage place, and neutral ones at
			// the origin place when it is nonzero. Incoming documents keep 0 and read the
			// article's stock across places.
			var lagerplatzIdForBestand = 0;
			if (mdeBuilder.MdeBelegart.Bestandswirkung < 0)
				lagerplatzIdForBestand = mdePos.LagerPlatzID;
			else if (mdeBuilder.MdeBelegart.Bestandswirkung == 0)
				lagerplatzIdForBestand = mdePos.HerkunftsLPKennung.GetValueOrDefault() != 0 ? mdePos.HerkunftsLPKennung.GetValueOrDefault() : mdePos.LagerPlatzID;

			if (palPos != null)
			{
				chargen = new List<ChargeBestandItem>();
				chargen.AddRange(palPos.Chargen.Select(a => new ChargeBestandItem
				{
					Artikel = palPos.Artikelnummer,
					AuspraegungId = palPos.AuspraegungID.GetValueOrDefault(),
					Charge = a.Charge,
					Bestand = a.Menge.GetValueOrDefault(),
					Verfallsdatum = a.Verfallsdatum,
					ErstelltDatum = a.ErstelltDatum,
					Freigabestatus = posRef.Paletten[0].PaletteItem.FreigabeStatus.HasValue ? (short?)posRef.Paletten[0].PaletteItem.FreigabeStatus.GetValueOrDefault() : null
				}));

				// Keeps only entries whose batch appears on the pallet, compared
				// case-insensitively.
				chargen = chargen.Where(c => palPos.Chargen.Exists(ch => ch.Charge.ToLower() == c.Charge.ToLower())).ToList();
			}
			else if (mdePos.Chargenpflicht > 1)
			{
				var chargeDataProvider = new LagerbestandDataProvider(null);
				var basebestand = await chargeDataProvider.GetChargenBestand(mdeBuilder.MdeBeleg.Arbeitsplatz, mdePos.Artikelnummer, mdePos.AuspraegungID, lagerplatzIdForBestand, mdeBuilder.MdeBelegart.FreigabeStatusZulaessigModus);
				chargen = basebestand.OrderBy(a => a.Verfallsdatum).ToList();
				// Stock by article can list the same batch for several places, so equal keys are
				// merged. For example, batch A with 5 and 3 becomes one entry with Bestand 8.
				if (lagerplatzIdForBestand == 0 && mdeBuilder.MdeBelegart.Bestandswirkung == 1)
				{
					// wenn Bestand per Artikel gefunden wird sammeln und groupieren
					chargen = basebestand.GroupBy(c => new
					{
						c.Artikel,
						c.AuspraegungId,
						c.Charge,
						c.ChargeExtern,
						c.Verfallsdatum,
						c.Freigabestatus,
						c.ErstelltDatum
					})
					.Select(g => new ChargeBestandItem
					{
						Artikel = g.Key.Artikel,
						AuspraegungId = g.Key.AuspraegungId,
						Charge = g.Key.Charge,
						ChargeExtern = g.Key.ChargeExtern,
						Verfallsdatum = g.Key.Verfallsdatum,
						Freigabestatus = g.Key.Freigabestatus,
						ErstelltDatum = g.Key.ErstelltDatum,
						Bestand = g.Sum(x => x.Bestand),
						Menge = g.Sum(x => x.Menge ?? 0)
					}).OrderBy(a => a.Verfallsdatum).ToList();

				}
			}

			if (palPos == null && mdeBuilder.MdeBelegart.Bestandswirkung <= 0)
			{
				// For outgoing and neutral documents, quantities this position already books count
				// as available again. For example, stock 2 plus 3 already booked gives Bestand 5.
				var belegPos = mdeBuilder.MdeBeleg.Positionen.Find(a => a.MdeBelPosID == mdePos.MdeBelPosID && a.MdeBelPosStID == mdePos.MdeBelPosStID);
				if (!String.IsNullOrWhiteSpace(belegPos?.Artikelnummer))
				{
					foreach (var charge in belegPos.Referenzen.SelectMany(a => a.Chargen))
					{
						var cb = chargen?.Find(c => c.Charge.ToLower() == charge.Charge.ToLower());
						if (cb != null) cb.Bestand += charge.Menge.GetValueOrDefault();
					}
				}
			}


			// Batches already in the reference preset the Menge of matching stock entries. For
			// incoming documents, unmatched ones are added at the top with Bestand 0.
			foreach (var charge in posRef.Chargen)
			{
				var cb = chargen?.Find(c => c.Charge.ToLower() == charge.Charge.ToLower());
				if (cb != null)
					cb.Menge = charge.Menge;
				else
					// einlagern: eine Charge, die in im Beleg ist aber nicht im Bestand => in Liste zeigen
					// zeigt die Charge ganz oben in der Liste an
					if (mdeBuilder.MdeBelegart.Bestandswirkung == 1)
					if (chargen != null)
						chargen.Insert(0, new ChargeBestandItem
						{
							Artikel = posRef.Parent.Artikelnummer,
							AuspraegungId = posRef.Parent.AuspraegungID,
							Charge = charge.Charge,
							ChargeExtern = charge.ChargeExtern,
							Verfallsdatum = charge.Verfallsdatum,
							Menge = charge.Menge.GetValueOrDefault(),
							Bestand = 0,
							NewItem = true
						});
			}

			// A scanned batch gets a preset only while the reference holds no batches. It is
			// capped by its stock, so Bestand 4 with mengeBasis 10 presets 4.
			if (mdePos.InitialBarcodeResult != null && mdePos.InitialBarcodeResult.ContainsKey("Chargenummer") && posRef.Chargen.Count == 0)
			{
				var cb2 = chargen?.Find(c => c.Charge.ToLower() == mdePos.InitialBarcodeResult["Chargenummer"].ToLower());

				if (cb2 != null) cb2.Menge = Math.Min(cb2.Bestand, mengeBasis);
			}

			if (mdeBuilder.MdeBelegart.Bestandswirkung == 1 || (mdeBuilder.MdeBelegart.IstVKBelegBool && mdePos.Chargenpflicht == 1 && palPos == null))
			{
				// Collects the batches of every position in the document with the same article and
				// variant, and adds the missing ones as new entries with zero quantity.
				var sollBelegPos = mdeBuilder.MdeBeleg.PositionenFlattern().Where(a => a.Artikelnummer == mdePos.Artikelnummer && a.AuspraegungID == mdePos.AuspraegungID).SelectMany(a => a.Referenzen).SelectMany(a => a.Chargen);
				foreach (var charge in sollBelegPos)
				{
					var cb2 = chargen?.Find(c => c.Charge.ToLower() == charge.Charge.ToLower());
					if (cb2 == null)
					{
						chargen?.Insert(0, new ChargeBestandItem
						{
							Artikel = mdePos.Artikelnummer,
							AuspraegungId = mdePos.AuspraegungID,
							Charge = charge.Charge,
							ChargeExtern = charge.ChargeExtern,
							Verfallsdatum = charge.Verfallsdatum,
							Menge = 0,
							Bestand = 0,
							NewItem = true
						});
					}
				}
			}

			// Ausprägung von Belegart-Chargensollbestand
			if (mdePos.SollBelegPosition != null && mdeBuilder.MdeBelegart.SollChargenModus > 0)
			{
				// Sollchargen
				var sollBelegPos = mdePos.SollBelegPosition.Referenzen.SelectMany(a => a.Chargen);
				// Target batches missing from the stock are inserted at the top as new entries, so
				// they can still be chosen.
				foreach (var charge in sollBelegPos)
				{
					var cb = chargen?.Find(c => c.Charge.ToLower() == charge.Charge.ToLower());
					if (cb == null)
					{
						chargen?.Insert(0, new ChargeBestandItem
						{
							Artikel = mdePos.Artikelnummer,
							AuspraegungId = mdePos.AuspraegungID,
							Charge = charge.Charge,
							ChargeExtern = charge.ChargeExtern,
							Verfallsdatum = charge.Verfallsdatum,
							Menge = 0,
							Bestand = 0,
							NewItem = true
						});
					}
				}

				// Barcode aus Soll
				// eine Charge, die im Barcode enthalten ist, aber nicht im Soll steht => Menge zurücksetzen
				if (mdePos.InitialBarcodeResult != null && mdePos.InitialBarcodeResult.ContainsKey("Chargenummer"))
				{
					var cb = chargen?.Find(c => c.Charge.ToLower() == mdePos.InitialBarcodeResult["Chargenummer"].ToLower());

					// A scanned batch that is not among the target batches loses its preset.
					// Like the lookups above, this comparison ignores case.
					if (cb != null && !mdePos.SollBelegPosition.Referenzen.SelectMany(a => a.Chargen).Any(c => c.Charge.ToLower() == cb.Charge.ToLower()))
						cb.Menge = null;
				}
			}

			// Null only when neither a pallet nor the obligation rules produced a list.
			return chargen;
		}
	}
}
