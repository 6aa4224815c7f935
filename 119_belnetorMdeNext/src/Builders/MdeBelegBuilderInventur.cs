using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.ViewModels;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;
using belnetor.Extensions;
using belnetor.Mde.Next.Validators;
using MvvmHelpers.Commands;
using System;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Tools;
using belnetor.Extensions.Data.FromSage;
using Xamarin.Essentials;

namespace belnetor.Mde.Next.Builders
{
    /// <summary>
    /// Builds inventory documents. Each round picks an inventory document, or reuses the previous
    /// one's references, and then runs position entry. It keeps starting new rounds while entry
    /// succeeds and the multi-document mode allows it.
    /// </summary>
    public class MdeBelegBuilderInventur : MdeBelegBuilderBase
    {
        /// <summary>
        /// After the base constructor has run, an undefined quantity kind is replaced with Frei, so
        /// later quantity handling starts from a concrete kind.
        /// </summary>
        public MdeBelegBuilderInventur(INavigation navigation, MdeBelegartenItem belegart)
            : base(navigation, belegart)
        {
            if (Mengenart == ArtikelMengenart.Undefiniert)
                Mengenart = ArtikelMengenart.Frei;
        }

        /// <summary>
        /// Validators are registered on top of the base set: storage location checks first, then
        /// blocked locations, then article, pallet and quantity checks.
        /// </summary>
        protected override void InitValidators()
        {
            base.InitValidators();

            Validator.AddValidator(new IVBelegLagerplatzValidator());
            Validator.AddValidator(new ActiveLagerplatzValidator());

            // A positive stock effect on the document type selects the target-location variant of
            // the forbidden-location check; zero or negative selects the plain variant.
            if (MdeBelegart.Bestandswirkung > 0)
            {
                Validator.AddValidator(new VerboteneZielLagerortValidator());
            }
            else
            {
                Validator.AddValidator(new VerboteneLagerortValidator());
            }

            Validator.AddValidator(new SperrLagerOrtValidator());
            Validator.AddValidator(new SperrLagerplatzValidator());

            Validator.AddValidator(new ArtikelAktivValidator());
            Validator.AddValidator(new ArtikelLagerfuerungValidator());
            Validator.AddValidator(new ArtikelAktivValidator());
            Validator.AddValidator(new ArtikelLagerfuerungValidator());
            Validator.AddValidator(new PaletteBestandValidator());
            Validator.AddValidator(new PaletteFreigabeStatusValidators());
            Validator.AddValidator(new PaletteTmpGesscannetValidator());
            Validator.AddValidator(new PalettePosSingletoneValidator());
            // This is the only validator registered under the "Menge" key; every other one here is
            // added without a key.
            Validator.AddValidator("Menge", new MengeInputZeroValidator());
            Validator.AddValidator(new MengeSuggestedValidator());
            Validator.AddValidator(new MengeGreaterThanLagerbestandValidator());
            Validator.AddValidator(new MengeGreaterThanSollPosRestValidator());
            Validator.AddValidator(new MdeBelPosLagerplatzNotNullValidator());
        }

        /// <summary>
        /// Repeats Restart until a round does not return Success or the multi-document mode is Aus,
        /// then pops the page once. If an exception occurs, its message is shown and the page is
        /// not popped.
        /// </summary>
        public override async Task StartWorkflow()
        {
            try
            {
                BelegErfasungResultMessage resultMessage = await Restart();
                // A null result also ends the loop, because the null-conditional access yields
                // null, which never equals Success.
                while (resultMessage?.Type == ValidationMessageType.Success
                    && MdeBelegart.MultiBelegModus != MultiBelegMode.Aus)
                {
                    resultMessage = await Restart();
                }
                await _navigation.PopAsync();
            }
            catch (Exception ex)
            {
                var message = ex.Message;
                new MdeBaseViewModel(_navigation).ShowError(message);
            }
        }

        /// <summary>
        /// One document round: reset the document, fill in the header references, run the base
        /// workflow, then capture positions. It returns the result that StartWorkflow uses to
        /// decide whether to start another round.
        /// </summary>
        private async Task<BelegErfasungResultMessage> Restart()
        {
            // The clone is taken before Clear, so the previous Empfaenger and Referenznummer can
            // still be read after InitBeleg has run.
            MdeBeleg letzterBeleg = MdeBeleg?.Clone();
            Clear();
            // In NurLetzterBeleglager mode with a non-blank previous Empfaenger, the selection
            // list is skipped and the last document's references are copied. In every other case
            // the user must choose, and cancelling returns Cancel, which stops the StartWorkflow
            // loop.
            if (MdeBelegart.MultiBelegModus == MultiBelegMode.NurLetzterBeleglager && (letzterBeleg != null) && (!string.IsNullOrWhiteSpace(letzterBeleg.Empfaenger)))
            {
                MdeBeleg.Empfaenger = letzterBeleg.Empfaenger;
                MdeBeleg.Referenznummer = letzterBeleg.Referenznummer;
            }
            else
            {
                bool bout = await RequestInventureBeleg();
                if (!bout)
                    return new BelegErfasungResultMessage(ValidationMessageType.Cancel, null, false);
            }

            // The base workflow runs only after Empfaenger and Referenznummer are set on the fresh
            // document.
            await base.StartWorkflow();

            BelegErfasungResultMessage bout2 = await ProcessWorkflow();
            if (bout2?.Type == ValidationMessageType.Success)
                new MdeBaseViewModel().ShowSuccess(bout2.Message);
            return bout2;
        }

        /// <summary>
        /// When the document type's MengeArt is -1, Frei is forced after the base initialisation.
        /// </summary>
        protected override void InitBeleg()
        {
            base.InitBeleg();
            if (MdeBelegart.MengeArt == -1)
                Mengenart = ArtikelMengenart.Frei;
        }

        private void Clear()
        {
            InitBeleg();
        }

        /// <summary>
        /// Shows a searchable, refreshable list of inventory documents from the data provider. It
        /// returns false when nothing is picked; otherwise it copies the pick into the document
        /// header and returns true.
        /// </summary>
        protected virtual async Task<bool> RequestInventureBeleg()
        {
            DataTemplate itemTemplate = Application.Current.Resources["SollBeleg"] as DataTemplate;
            string searchCaption = (!string.IsNullOrWhiteSpace(MdeBelegart.LabelCaptionSearchField) ? _settingsService.GetTranslation(MdeBelegart.LabelCaptionSearchField) : AppResources.CaptionInventurBeleg);
            SelectItemBaseViewModel<MdeBelegListItem> viewModel = new SelectItemBaseViewModel<MdeBelegListItem>(_navigation, itemTemplate)
            {
                Title = _settingsService.GetTranslation(MdeBelegart.Bezeichnung),
                IsPullToRefreshEnabled = true,
                SearchCaption = searchCaption,
                GetExpression = async () =>
                {
                    return await new MdeBelegDataProvider(_navigation).GetIVbelege(MdeBelegart, true);
                }
            };
            // An empty or whitespace filter returns all data. Otherwise matching ignores case:
            // Feld1–Feld5 match on substring, and the three IDs only on exact text. For example,
            // "12" matches Feld3 "A120" or ReferenzBelID 12, but not ReferenzBelID 123. Any
            // exception is shown, and the list falls back to the unfiltered data.
            viewModel.FilterExpression = () =>
            {
                IEnumerable<MdeBelegListItem> bout3;
                try
                {
                    bout3 = (!string.IsNullOrWhiteSpace(viewModel.Filter) ? viewModel.Data.Where((MdeBelegListItem b) => (b.Feld1 ?? "").ToLower().Contains(viewModel.Filter.ToLower()) || (b.Feld2 ?? "").ToLower().Contains(viewModel.Filter.ToLower()) || (b.Feld3 ?? "").ToLower().Contains(viewModel.Filter.ToLower()) || (b.Feld4 ?? "").ToLower().Contains(viewModel.Filter.ToLower()) || (b.Feld5 ?? "").ToLower().Contains(viewModel.Filter.ToLower()) || b.ReferenzBelID.ToString().ToLower() == viewModel.Filter.ToLower() || b.ReferenzVorID.ToString().ToLower() == viewModel.Filter.ToLower() || b.MdeBelID.ToString().ToLower() == viewModel.Filter.ToLower()) : viewModel.Data);
                }
                catch (Exception ex)
                {
                    var message = ex.Message;
                    new MdeBaseViewModel(_navigation).ShowError(message);
                    bout3 = viewModel.Data;
                }
                return bout3;
            };
            MdeBelegListItem inventurBelegItem = await _navigation.NavigateToListSearchable(viewModel, autoReturnIfOneDataRecord: false);
            if (inventurBelegItem == null)
            {
                return false;
            }

            // The document ID is stored as text in Empfaenger; the storage location search in
            // ProcessWorkflow parses it back with int.Parse.
            MdeBeleg.Empfaenger = inventurBelegItem.ReferenzBelID.ToString();
            MdeBeleg.Referenznummer = inventurBelegItem.Feld1;

            return true;
        }

        private async Task<BelegErfasungResultMessage> ProcessWorkflow()
        {
            string titleCaption2 = MdeBeleg.Empfaenger + " " + AppResources.TrennzeichenPunkt + " " + MdeBeleg.Referenznummer;
            PositionErfassungViewModel vm = new PositionErfassungViewModel(_navigation, this)
            {
                TitleCaption1 = _settingsService.GetTranslation(MdeBelegart.Bezeichnung),
                TitleCaption2 = (!string.IsNullOrWhiteSpace(titleCaption2) ? titleCaption2 : _settingsService.MdeUser.UserName)
            };
            // Searches inventory storage locations for the document ID held in Empfaenger, using
            // the typed Kurzbezeichnung, and assigns the result to the current position.
            vm.SelectLagerPlatzCommand = new AsyncCommand(async () =>
            {
                LagerplaetzeItem lp = await new LagerplatzDataProvider(_navigation).SearchInventurAsync(int.Parse(MdeBeleg.Empfaenger), 1, 1000, vm.Kurzbezeichnung, true);
                await vm.SetLagerplatz(vm.MdeBelegPosition, lp, false);
                if (vm.MdeBelegPosition.ArtikelItem != null)
                {
                    // ArtikelItem bereits gesetzt
                    MengePosition menge = await MengenVorschlagHandlerPps.SuggestMenge(this, vm.MdeBelegPosition);
                    // A null suggestion gives a lifted comparison of false, so nothing is set. A
                    // base quantity of zero or more is converted into the position's MengeArt,
                    // with the default used when MengeArt is null.
                    if (menge?.MengeBasis >= 0)
                    {
                        vm.Menge = vm.MdeBelegPosition.MengenCalculator.GetMenge(menge.MengeBasis, vm.MdeBelegPosition.MengeArt.GetValueOrDefault(), false).ToString();
                    }
                }
            });

            // Header info is requested before position entry. The result of RequestPositionen goes
            // back through Restart to decide whether another round starts.
            await RequestMdeBelegKopfInfo(vm);

            BelegErfasungResultMessage bout5 = await RequestPositionen(vm, null);
            return bout5;
        }
    }
}
