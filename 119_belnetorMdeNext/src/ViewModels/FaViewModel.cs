/*
 * Backs a page where the user picks a production order (FA) by scanning or typing its number or by
 * choosing it from a searchable list, and then confirms it. Typed input goes through
 * SetFaBelegCommandAsync, which asks the builder to interpret it, loads the order and stores it
 * through SetFaBeleg, which also refreshes the derived display properties.
 * ApplyFaBelegCommandAsync runs the builder's validators, pops the page and completes
 * _taskCompletionSource with the chosen item. When the document type enables auto-confirmation,
 * selecting or loading an order chains straight into the apply step. Two flags keep the set and
 * apply commands from overlapping.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Tools;
using belnetor.Mde.Next.Views;
using MvvmHelpers.Commands;
using MvvmHelpers.Interfaces;
using Rg.Plugins.Popup.Extensions;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Extended;
using Label = Xamarin.Forms.Label;
using AppResources = belnetor.Mde.Next.Resources.AppResources;

namespace belnetor.Mde.Next.ViewModels
{
	public class FaViewModel : MdeBaseViewModel
	{
		private FaBelegItem _faBelegItem;
		/// <summary>
		/// Supplies the document type settings, the input-event hook and the validators used by the
		/// commands; the parameterless constructor leaves it null.
		/// </summary>
		public readonly MdeBelegBuilderBase MdeBuilder;
		private readonly bool _showMemo;
		private string _faBelId;

		public IAsyncCommand SelectFaBelegCommand { get; set; }
		public IAsyncCommand SetFaBelegCommand { get; set; }
		public IAsyncCommand ApplyFaBelegCommand { get; set; }
		public IAsyncCommand ShowMemoCommand { get; set; }

		/// <summary>
		/// Callback run in each command's finally block; it may be null.
		/// </summary>
		public Action SetFaFocus { get; set; }

		public FaBelegItem FaBelegItem
		{
			get => _faBelegItem;
			set
			{
				_faBelegItem = value;
				OnPropertyChanged();
			}
		}

		/// <summary>
		/// The setter only raises PropertyChanged, so assigning any value refreshes the binding.
		/// For example, Fertigungmenge 10, Istmenge 4, DezimalstellenLager 2 and unit "Stk" give
		/// "6.00 Stk", with separators from the current culture.
		/// </summary>
		public string MengeToProduceRest
		{
			get
			{
				if (FaBelegItem == null) return null;

				return (FaBelegItem.Fertigungmenge - FaBelegItem.Istmenge).ToString($"N{FaBelegItem.DezimalstellenLager}") + " " + FaBelegItem?.Lagermengeneinheit;
			}
			set { OnPropertyChanged(); }
		}

		/// <summary>
		/// Like MengeToProduceRest, the setter exists only to raise PropertyChanged.
		/// </summary>
		public string MenegToProduceTotal
		{
			get => FaBelegItem?.Fertigungmenge.ToString($"N{FaBelegItem?.DezimalstellenLager}") + " " + FaBelegItem?.Lagermengeneinheit;
			set { OnPropertyChanged(); }
		}

		/// <summary>
		/// True only when the constructor allowed memos, an item is loaded and its memo is not
		/// empty.
		/// </summary>
		public bool ShowFaBelegMemo
		{
			get
			{
				if (!_showMemo) return false;
				if (FaBelegItem == null) return false;
				return !string.IsNullOrEmpty(FaBelegItem.Memo);
			}
			set { OnPropertyChanged(); }
		}

		public string FaBelegMemo => FaBelegItem?.Memo;

		public string FaBelId
		{
			get => _faBelId;
			set
			{
				_faBelId = value;
				OnPropertyChanged();
			}
		}

		public bool ProjektnummerVisible
		{
			get => !string.IsNullOrWhiteSpace(FaBelegItem?.Projektnummer);
			set
			{
				OnPropertyChanged();
			}
		}

		public bool ShowFaBelegInfo
		{
			get => FaBelegItem != null;
			set { OnPropertyChanged(); }
		}

		private bool InSubmitApplyFaBelegCommand = false;
		private bool InSubmitSetFaBelegCommand = false;

		public FaViewModel()
		{
		}

		public FaViewModel(INavigation navigation, MdeBelegBuilderBase builder, bool showFaBelegMemo)
		{
			Navigation = navigation;
			MdeBuilder = builder;
			_showMemo = showFaBelegMemo;

			// Each command can always execute; overlapping runs are limited by the InSubmit flags
			// instead.
			SelectFaBelegCommand = new AsyncCommand(SelectLagerortEmpfaengerCommandAsync, (o) => true, null, false);
			SetFaBelegCommand = new AsyncCommand(SetFaBelegCommandAsync, (o) => true, null, false);
			ApplyFaBelegCommand = new AsyncCommand(ApplyFaBelegCommandAsync, (o) => true, null, false);
			ShowMemoCommand = new AsyncCommand(ShowMemoCommandAsync, (o) => true, null, false);
		}

		private async Task InitFaBeleg()
		{
			var beleg = await SelectFaBeleg();
			SetFaBeleg(beleg);
		}

		/// <summary>
		/// A null item clears the display but keeps FaBelId, so the error text can still name the
		/// number that failed. The empty assignments only raise change notifications for the
		/// computed quantity strings.
		/// </summary>
		private void SetFaBeleg(FaBelegItem faBeleg)
		{
			FaBelegItem = faBeleg;
			if (faBeleg != null) FaBelId = faBeleg.BelId.ToString();
			ShowFaBelegInfo = faBeleg != null;
			MenegToProduceTotal = "";
			MengeToProduceRest = "";
			OnPropertyChanged(nameof(ShowFaBelegMemo));
			OnPropertyChanged(nameof(FaBelegMemo));
			OnPropertyChanged(nameof(ProjektnummerVisible));
		}

		/// <summary>
		/// Select fa beleg
		/// </summary>
		private async Task<FaBelegItem> SelectFaBeleg()
		{
			var itemTemplate = Application.Current.Resources["BelegFa"] as DataTemplate;
			var searchCaption = !string.IsNullOrWhiteSpace(MdeBuilder.MdeBelegart.LabelCaptionSearchField)
				? SettingsService.GetTranslation(MdeBuilder.MdeBelegart.LabelCaptionSearchField)
				: AppResources.CaptionFertigungsauftrag;
			var viewModel = new SelectItemBaseViewModel<FaBelegItem>(Navigation, itemTemplate)
			{
				Filter = FaBelId?.ToString(),
				Title = $"{AppResources.CaptionFertigungsauftrag} {AppResources.CaptionSelect}",
				Title2 = !string.IsNullOrWhiteSpace(Subtitle) ? Subtitle : SettingsService.GetTranslation(MdeBuilder.MdeBelegart.Bezeichnung),
				SearchCaption = searchCaption,
				GetExpression = async () => await new FaBelegeDataProvider(Navigation).GetAll()
			};
			// BelId is matched as-is, while the three text fields are upper-cased on both sides
			// for a case-insensitive match. For example, filter "we" matches Matchcode "Welle",
			// and "12" matches BelId 3120.
			viewModel.FilterExpression = () => viewModel.Data?.Where(b =>
				b.BelId.ToString().Contains(viewModel.Filter) ||
				(b.Matchcode ?? "").ToUpper().Contains(viewModel.Filter.ToUpper()) ||
				(b.Artikelnummer ?? "").ToUpper().Contains(viewModel.Filter.ToUpper()) ||
				(b.Projektnummer ?? "").ToUpper().Contains(viewModel.Filter.ToUpper())
			);
			var result = await Navigation.NavigateToListSearchable<FaBelegItem>(viewModel);
			return result;
		}

		/// <summary>
		/// Returns true, if EmpfaengerAutoBestaetigen
		/// </summary>
		private async Task<bool> EmpfaengerAutoBestaetigen()
		{
			try
			{
				// Auto-confirmation happens only when the document type enables it and an order is
				// loaded.
				if (!MdeBuilder.MdeBelegart.IstEmpfaengerAutoBestaetigenBool) return false;
				if (FaBelegItem == null) return false;

				if (ApplyFaBelegCommand != null)
					await ApplyFaBelegCommand.ExecuteAsync();

				return true;
			}
			catch (Exception e)
			{
				// Errors from the chained apply are shown in a direct alert rather than through
				// ShowError.
				await Application.Current.MainPage.DisplayAlert("Fehler", e.Message, "OK");
				return false;
			}
		}

		private void ShowError()
		{
			// A failed number is named in the message; with no number the user is asked to enter
			// one.
			if (!string.IsNullOrWhiteSpace(FaBelId))
				ShowError(string.Format(AppResources.ErrorFaBelegInitFailed, FaBelId));
			else
				ShowError($"{AppResources.CaptionFertigungsauftrag} eingeben.");
		}

		#region Command Handler

		/// <summary>
		/// If the selection throws, SetFaBeleg is not reached, so any previously loaded item stays
		/// and auto-confirmation still runs on it.
		/// </summary>
		private async Task SelectLagerortEmpfaengerCommandAsync()
		{
			try
			{
				await InitFaBeleg();
			}
			catch (Exception ex)
			{
				ShowError(ex.Message);
			}
			finally
			{
				SetFaFocus?.Invoke();
			}

			await EmpfaengerAutoBestaetigen();
		}

		private async Task SetFaBelegCommandAsync()
		{
			try
			{
				if (InSubmitSetFaBelegCommand) return;
				InSubmitSetFaBelegCommand = true;

				// The builder may translate the raw input, such as a scanned code, into an order
				// id; only a positive id replaces FaBelId.
				var validateRequest = await MdeBuilder.ProcessUserInputEvent(BelegartenUserInputEvents.UserInputFertigungsauftrag, FaBelId);
				if (validateRequest != null && validateRequest.FaBelID > 0)
					FaBelId = validateRequest.FaBelID.ToString();

				// Non-numeric text or "0" clears the field and shows the prompt, so nothing is
				// loaded.
				if (!int.TryParse(FaBelId, out var faId) || faId == 0)
				{
					FaBelId = null;
					ShowError();
					return;
				}

				// Entering the number of the order already loaded skips the reload and confirms it
				// at once.
				if (FaBelegItem != null && FaBelegItem.BelId.ToString() == FaBelId)
				{
					await ApplyFaBelegCommand.ExecuteAsync();
					return;
				}

				var faBeleg = await new FaBelegeDataProvider(Navigation).Get(faId);

				// A missing order still goes through SetFaBeleg(null), which clears the previous
				// order's display.
				if (faBeleg == null)
					ShowError();

				SetFaBeleg(faBeleg);
			}
			catch (Exception e)
			{
				ShowError(e.Message);
			}
			finally
			{
				InSubmitSetFaBelegCommand = false;
				SetFaFocus?.Invoke();
			}

			// Runs after the finally block, so the set flag is already released when the apply
			// step starts.
			await EmpfaengerAutoBestaetigen();
		}

		private async Task ApplyFaBelegCommandAsync()
		{
			// Guards against re-entry: the scanner Enter key and the button can both fire this
			// command, and SetFaBelegCommandAsync may call it again through
			// EmpfaengerAutoBestaetigen while the first run is still awaiting. A rejected call
			// returns before the try, so its finally does not release the running call's flag.
			if (InSubmitApplyFaBelegCommand) return;
			InSubmitApplyFaBelegCommand = true;
			try
			{

				// Lets the user confirm a typed number without pressing the set action first.
				if (FaBelegItem == null && !string.IsNullOrWhiteSpace(FaBelId))
					await SetFaBelegCommand.ExecuteAsync();

				if (FaBelegItem == null)
				{
					ShowError();
					return;
				}

				// Validierung der eigenen Eingaben
				if (MdeBuilder != null)
				{
					// Both the builder's own validator and the submit event can cancel the
					// confirmation; in either case the page stays open.
					if (MdeBuilder.Validator != null)
						if (!await MdeBuilder.Validator.Validate(FaBelegItem))
							return;

					var valResult = await MdeBuilder.ValidateEvent(BelegartenSubmitEvents.SubmitFertigungsauftrag, FaBelegItem.BelId.ToString());
					if (!valResult)
						return;
				}

				// The page is popped before the result is set, so the awaiting caller continues
				// only after the page is gone.
				await Navigation.PopAsync();
				_taskCompletionSource.SetResult(FaBelegItem);
			}
			catch (Exception e)
			{
				ShowError(e.Message);
			}
			finally
			{
				InSubmitApplyFaBelegCommand = false;
				SetFaFocus?.Invoke();
			}
		}

		private async Task ShowMemoCommandAsync()
		{
			try
			{
				var seperator = AppResources.TrennzeichenPunkt;
				var l = new List<string>();
				l.Add(FaBelegItem?.BelId.ToString());
				l.Add(FaBelegItem?.Matchcode);
				// Blank parts are skipped, so an order 4711 with Matchcode "Welle" gives "4711",
				// the separator, then "Welle", and a missing Matchcode gives just "4711".
				var title = string.Join(seperator, l.Where(a => !string.IsNullOrWhiteSpace(a)).ToArray());

				var page = new MemoPage(SettingsService)
				{
					Memo = FaBelegItem.Memo,
					Title1 = AppResources.CaptionMemo,
					Title2 = title
				};
				await Navigation.PushAsync(page);
			}
			catch (Exception e)
			{
				ShowError(e.Message);
			}
		}

		#endregion
	}
}
