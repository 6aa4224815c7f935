using belnetor.Extensions.Data;
using belnetor.Extensions.Data.FromSage;
using belnetor.Mde.Next.Behaviors;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Views;
using MvvmHelpers.Commands;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.CommunityToolkit.ObjectModel;
using Xamarin.CommunityToolkit.UI.Views;
using Xamarin.Essentials;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
	/// <summary>
	///   <para>Wird benutzt im Dialog Positionserfassung.</para>
	/// </summary>

	public partial class PositionErfassungViewModel : MdeBaseViewModel
	{
		#region --- Methods ---

		/** <summary>   Validierung der Eingabewerte.
		</summary> <param name="artItem">  Der Artikel</param><param name="artVariantItem">    Die Artikelvariante</param><param name="lagerPlatzItem">    Der Lagerplatz</param>
		 */

		public async Task<bool> Validate(ArtikelItem artItem, ArtikelVariantenItem artVariantItem, LagerplaetzeItem lagerPlatzItem)
		{
#if OTHER_VERSION // ArtikelMengenart.Online_Komm/Offline_Online_Komm (picking modes) exist nowhere in this version
			// Purchase documents sync the article with the supplier only for Online_Komm and only
			// when a recipient is set; an empty or whitespace recipient skips the sync.
			if (MdeBuilder.MdeBelegart.IstEKBelegBool && Mengenart == ArtikelMengenart.Online_Komm && string.IsNullOrWhiteSpace(MdeBuilder.MdeBeleg.Empfaenger) == false)
			{
				await new ArtikelDataProvider(Navigation)
				{
					Title = AppResources.CaptionSelectArtikel,
					Title2 = string.IsNullOrWhiteSpace(TitleCaption2) ? SettingsService.GetTranslation(MdeBuilder.MdeBelegart.Bezeichnung) : TitleCaption2
				}.SyncArtikelWithLieferant(artItem, artVariantItem, MdeBuilder.MdeBeleg.Empfaenger);
			}

			// Sales documents sync with the customer for both Online_Komm and Offline_Online_Komm,
			// again only with a non-blank recipient.
			if (MdeBuilder.MdeBelegart.IstVKBelegBool && (Mengenart == ArtikelMengenart.Online_Komm || Mengenart == ArtikelMengenart.Offline_Online_Komm) && string.IsNullOrWhiteSpace(MdeBuilder.MdeBeleg.Empfaenger) == false)
			{
				await new ArtikelDataProvider(Navigation)
				{
					Title = AppResources.CaptionSelectArtikel,
					Title2 = string.IsNullOrWhiteSpace(TitleCaption2) ? SettingsService.GetTranslation(MdeBuilder.MdeBelegart.Bezeichnung) : TitleCaption2
				}.SyncArtikelWithKunde(artItem, artVariantItem, MdeBuilder.MdeBeleg.Empfaenger);
			}

#endif
			// The position is built from the target (Soll) line before any validation, so a failed
			// check below returns false without MdeBelegPosition having been replaced.
			var pos = await MdeBuilder.InitMdebelegPosition(artItem, artVariantItem, lagerPlatzItem, MdeBelegPosition.SollBelegPosition);
			if (await MdeBuilder.Validator.Validate(artItem) == false) return false;
			if (await MdeBuilder.Validator.Validate(new Tuple<ArtikelItem, ArtikelVariantenItem>(artItem, artVariantItem)) == false) return false;
			// Checks the storage place against the article being entered, artItem.
			if (await MdeBuilder.Validator.Validate(new Tuple<ArtikelItem, LagerplaetzeItem>(artItem, lagerPlatzItem)) == false) return false;
			//now we have valid item's//
			if (pos.SollBelegPosition?.LagerPlatzID > 0)
			{
				// The target line may carry only the place ID; the place is looked up by that ID
				// and attached so that it can fill in a missing lagerPlatzItem below.
				if (pos.SollBelegPosition.Lagerplatz == null)
				{
					var item = await new LagerplatzDataProvider(Navigation).SearchAsync(0, 0, pos.SollBelegPosition.LagerPlatzID.ToString());
					if (item != null) pos.SollBelegPosition.SetLagerplatz(item);
				}

				if (lagerPlatzItem == null) lagerPlatzItem = pos.SollBelegPosition.Lagerplatz;
			}

			// Releases the old target line only when the new position points to a different one;
			// releasing it when it is the same would drop a lock the new position still needs.
			if (MdeBelegPosition?.SollBelegPosition != pos.SollBelegPosition) await RelieseSollPosition();
			MdeBelegPosition = pos;

			if (lagerPlatzItem == null)
			{
				// Falls back to the article's default place when neither the input nor the target
				// line gives one; a PlatzID of zero or less leaves the place unset.
				if (artItem.PlatzID > 0)
				{
					var item = await new LagerplatzDataProvider(Navigation).SearchAsync(0, 0, artItem.PlatzID.ToString());
					if (item != null)
					{
						await SetLagerplatz(pos, item, true);
					}
				}
			}
			else
			{ await SetLagerplatz(pos, lagerPlatzItem, true); }

			var suggestMenge = await MengenVorschlagHandlerPps.SuggestMenge(MdeBuilder, MdeBelegPosition);
			// A suggested base quantity of zero still fills Menge, but only a positive one below
			// confirms the position automatically; null or negative leaves Menge as entered.
			if (suggestMenge?.MengeBasis >= 0)
				Menge = MdeBelegPosition.MengenCalculator.GetMenge(suggestMenge.MengeBasis, MdeBelegPosition.MengeArt.GetValueOrDefault()).ToString();

			var headerCaption = string.Join(AppResources.TrennzeichenPunkt, new string[] { MdeBelegPosition.Artikelnummer, MdeBelegPosition.Bezeichnung1 });
			var userFieldsService = new UserFieldsService(Navigation);
			// The user fields are edited on a clone and written back only when accepted, so
			// cancelling keeps the previous values and aborts validation.
			var currentUdf = MdeBelegPosition.UserDefinedFields.Clone();
			var accepted = await userFieldsService.RequestUserFields(UserFieldAnzeigeModus.PositionsEingabe, MdeBuilder, MdeBelegPosition.UserDefinedFieldsClassName, currentUdf, MdeBelegPosition, AppResources.CaptionUserFields, headerCaption);
			if (accepted == false) { SetFocus?.Invoke(null); return false; }
			MdeBelegPosition.UserDefinedFields = currentUdf;
			OnPropertyChanged(nameof(MengeBezeichnung));
			// Keeps the raw scanned input before the entry field is replaced by the article
			// number.
			MdeBelegPosition.InitialUserInput = VENummer;
			VENummer = MdeBelegPosition.Artikelnummer;
			OnPropertyChanged(nameof(MdeBelegPosition));
			OnPropertyChanged(nameof(AuspraegungTextShown));
			OnPropertyChanged(nameof(AuspraegungTextShownVisible));
			OnPropertyChanged(nameof(Bezeichnung2Visible));
			OnPropertyChanged(nameof(MengeInfoTextShown));
			OnPropertyChanged(nameof(MengeInfoTextShownVisible));
			OnPropertyChanged(nameof(RestMenge));
			OnPropertyChanged(nameof(RestMengeBadgeColor));
			OnPropertyChanged(nameof(RestMengeVisible));
			OnPropertyChanged(nameof(SubmitColor));
			OnPropertyChanged(nameof(ShowFinishedLabelPosition));
			OnPropertyChanged(nameof(ShowFinishedLabelOnlineKomm));
			OnPropertyChanged(nameof(ShowFinishedLabelSaveBeleg));
			SetFocus?.Invoke(null);
			// Auto-confirm runs last, after all bindings are refreshed, because it moves on to the
			// next position.
			if (suggestMenge?.MengeBasis > 0)
			{
				// weiterschalten jetzt//
				await PositionAutoBestaetigen();
			}
			return true;
		}

		private async Task PositionInit(MdeBelegPosition pos, bool manual)
		{
			if (pos is null)
			{
				await RelieseSollPosition();
				MdeBelegPosition = new MdeBelegPosition() { Parent = MdeBuilder.MdeBeleg };
				// The placeholder with Parent set is replaced by the builder's suggestion; its
				// user fields are then loaded fresh for that suggestion's class.
				MdeBelegPosition = await MdeBuilder.SuggestNextPosition(new Behaviors.SuggestPositionBehavior());
				MdeBelegPosition.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(SettingsService.LocalConnection, null, MdeBelegPosition.UserDefinedFieldsClassName);
			}
			else
			{
				await RelieseSollPosition();
				MdeBelegPosition = pos;
			}

			// A position already in the document shows its stored shipping unit or article number
			// and its quantity.
			if (pos != null && pos.Parent.Positionen.Contains(pos))
			{
				VENummer = MdeBelegPosition.PalettenPosItem?.Versandeinheit.ToString();
				if (string.IsNullOrWhiteSpace(VENummer)) VENummer = MdeBelegPosition.Artikelnummer;
				Menge = MdeBelegPosition.Menge.ToString();
			}
			else if (MdeBuilder.MdeBelegart.GetProperty<short>(10047) == 1)
			{
				VENummer = MdeBelegPosition.PalettenPosItem?.Versandeinheit.ToString();
				if (string.IsNullOrWhiteSpace(VENummer) && string.IsNullOrWhiteSpace(MdeBelegPosition.Artikelnummer) == false) VENummer = $"{MdeBelegPosition.Artikelnummer}:{MdeBelegPosition.AuspraegungID}";
				await HandleArtikelInput();
				await ShowPositionInfo(true);
			}

			Kurzbezeichnung = MdeBelegPosition.Lagerplatz?.Kurzbezeichnung;
			// An origin place takes precedence over the target place for the displayed short name.
			if (MdeBelegPosition.HerkunftLagerplatz != null) Kurzbezeichnung = MdeBelegPosition.HerkunftLagerplatz.Kurzbezeichnung;
			OnPropertyChanged(nameof(MdeBelegPosition));
			OnPropertyChanged(nameof(MengeBezeichnung));
			OnPropertyChanged(nameof(AuspraegungTextShown));
			OnPropertyChanged(nameof(AuspraegungTextShownVisible));
			OnPropertyChanged(nameof(Bezeichnung2Visible));
			OnPropertyChanged(nameof(MengeInfoTextShown));
			OnPropertyChanged(nameof(MengeInfoTextShownVisible));
			OnPropertyChanged(nameof(RestMenge));
			OnPropertyChanged(nameof(RestMengeBadgeColor));
			OnPropertyChanged(nameof(RestMengeVisible));
			OnPropertyChanged(nameof(SubmitColor));
			OnPropertyChanged(nameof(ShowFinishedLabelPosition));
			OnPropertyChanged(nameof(ShowFinishedLabelOnlineKomm));
			OnPropertyChanged(nameof(ShowFinishedLabelSaveBeleg));
			OnPropertyChanged(nameof(Menge));
			OnPropertyChanged(nameof(BilderCount));
			VeNummerReadonly = false;

			// Manual init of a position not yet in the document clears the entry fields so the
			// user scans afresh.
			if (manual && MdeBuilder.MdeBeleg.PositionenFlattern().Contains(MdeBelegPosition) == false)
			{
				VENummer = null;
				Menge = null;
			}
			else
			{
				VENummer = MdeBelegPosition.PalettenPosItem?.Versandeinheit.ToString();
				if (string.IsNullOrWhiteSpace(VENummer)) VENummer = MdeBelegPosition.Artikelnummer;
			}

			// Locks the target line of whatever position is now current; PositionInit always
			// released the previous one first.
			await MdeBuilder.LockSollBelegPosition(MdeBelegPosition.SollBelegPosition);

			SetFocus?.Invoke(null);
		}

		/// <summary>  Suggests the next position. Wird von aussen aufgerufen oder vom buildevormehover. </summary>
		/// <param name="suggestPositionBehavior"> The suggest position behavior. </param>
		/// <param name="forcePositionInit">    The force carried positions. </param>
#if OTHER_VERSION // other version of SuggestNextPosition (built: PositionErfassungViewModel.SuggestPosition.cs)
		public async Task SuggestNextPosition(SuggestPositionBehavior suggestPositionBehavior, bool forcePositionInit = false)
		{
			var result = await MdeBuilder.OnNewPositionSuggestionRequest(new MdeBelegartenEventRequest() { SuggestPositionBehavior = suggestPositionBehavior, ForcedPositionInit = forcePositionInit });
			var tuple = result.ArtikelVarianteTuple;
			MdeBelegPosition carriedPos = result.Position;
			var request = result.MdeBelegartenEventRequest;

			// A suggested article with a positive ID goes through full article initialization;
			// otherwise the carried or newly suggested position is shown and focus returns to the
			// default entry.
			if (tuple?.Item1?.ArtikelID > 0)
			{
				await InitPosition(tuple.Item1, tuple.Item2, null, forcePositionInit);
			}
			else
			{
				await PositionInit(carriedPos, false);
				LastEditext = SellistenArtikelInputType.VENummer;
				await SetEingabefelderOnBuildInfo(request);
				FocusOnDefaultEntry();
			}
		}
#endif

		#endregion Methods
	}
}
