/*
 * Builds and runs the capture of a document that moves stock between storage places, on top of the
 * shared builder base. InitValidators registers checks for storage places, articles, pallets,
 * quantities, batches and serial numbers, and some checks depend on the document type's settings.
 * StartWorkflow runs capture rounds through Restart. Each round first obtains a target document
 * and runs the base workflow, then ProcessWorkflow resets the document, asks for header info and
 * collects positions. Rounds repeat only while the previous one succeeded and the document type
 * enables multi-document mode.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using belnetor.Extensions.Data.FromSage;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Tools;
using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Validators;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Builders
{
    public class MdeBelegBuilderLager : MdeBelegBuilderBase
    {
        /// <summary>
        /// An undefined quantity kind falls back to plain item quantities, so every later quantity
        /// check works with a defined kind.
        /// </summary>
        public MdeBelegBuilderLager(INavigation navigation, MdeBelegartenItem belegart) : base (navigation, belegart) {
            if (Mengenart == ArtikelMengenart.hmaLSMMNichtDefiniert)
                Mengenart = ArtikelMengenart.hmaLSMMSachmengen;
        }

        protected override void InitValidators() {
            base.InitValidators();

            // Lagerplatzvalidation
            Validator.AddValidator<LagerplaetzeItem>(new ActiveLagerplatzValidator());

            // A positive stock effect means goods are booked into a place, so forbidden target
            // locations are checked; zero or negative checks the general forbidden-location list
            // instead.
            if (MdeBelegart.Bestandswirkung > 0)
                Validator.AddValidator<LagerplaetzeItem>(new VerboteneZielLagerortValidator());
            else
                Validator.AddValidator<LagerplaetzeItem>(new VerboteneLagerortValidator());

            Validator.AddValidator<LagerplaetzeItem>(new SperrLagerOrtValidator());
            Validator.AddValidator<LagerplaetzeItem>(new SperrLagerplatzValidator());

            // Artikelvalidation
            Validator.AddValidator<ArtikelItem>(new ArtikelAktivValidator());
            Validator.AddValidator<ArtikelItem>(new ArtikelLagerfuerungValidator());

            // Palettenvalidation
            Validator.AddValidator<PalettenItem>(new PaletteAktivValidator());
            Validator.AddValidator<PalettenItem>(new PaletteBestandValidator());
            Validator.AddValidator<PalettenItem>(new PaletteFreigabeStatusValidators());
            Validator.AddValidator<PalettenItem>(new PaletteTmpGesscannetValidator());
            Validator.AddValidator<PalettenPosItem>(new PalettePosSingletoneValidator());

            Validator.AddValidator<decimal?>("Menge", new MengeInputZeroValidator());
            Validator.AddValidator<Tuple<MdeBelegPosition, decimal?>>(new MengeSuggestedValidator());
            Validator.AddValidator<Tuple<MdeBelegPosition, decimal?>>(new MengeGreaterThanLagerbestandValidator());
            Validator.AddValidator<Tuple<MdeBelegPosition, decimal?>>(new MengeGreaterThanSollPosRestValidator());

            Validator.AddValidator<Tuple<ArtikelItem, ChargeBestandItem>>(new ChargeRestlaufzeitValidator());
            Validator.AddValidator<Tuple<ArtikelItem, ChargeBestandItem>>(new ChargeFreigabeStatusValidator());

            // Sollvalidation
            Validator.AddValidator<Tuple<MdeBelegPosition, ChargeBestandItem>>(new SollChargeValidator());
            Validator.AddValidator<Tuple<MdeBelegPosition, ChargeBestandItem, decimal>>(new ChargeBestandValidator());
            Validator.AddValidator<Tuple<MdeBelegPosition, SeriennummerItem>>(new SollSeriennummerValidator());

            Validator.AddValidator<ArtikelItem>(new ArtikelInAktiveValidator());

            // The check that an article and variant belong to the target document is registered
            // only for document types that work against a target document, because other types
            // have nothing to compare against.
            if (MdeBelegart.IstSollBelegBool)
                    Validator.AddValidator<Tuple<ArtikelItem,ArtikelVariantenItem>>(new ArtikelInSollBelegValidator());

            Validator.AddValidator<MdeBelegPosition>(new MdeBelPosLagerplatzNotNullValidator());
        }

        /// <summary>
        /// Any exception from a round ends the whole loop and is shown as an error, and in that
        /// case the page is not popped.
        /// </summary>
        public override async Task StartWorkflow() {
            try {
                var resultMessage = await Restart(false);

                // A round that returns None (no target document chosen) or any non-success type
                // stops the loop. Otherwise the next round is told whether the previous one
                // auto-saved, which is passed on as keepPreviousSollBeleg.
                while (resultMessage?.Type == ValidationMessageType.Success && MdeBelegart.MultiBelegModus != 0)
                    resultMessage = await Restart(resultMessage.AutoSaved);

                // Popping happens once, after the last round, so the user returns to the previous
                // page only when capturing is finished.
                await _navigation.PopAsync();
            } catch (Exception ex) {
                new MdeBaseViewModel(_navigation).ShowError(ex.Message);
            }
        }

        private async Task<BelegErfasungResultMessage> Restart(bool keepPreviousSollBeleg) {
            // Cancelling the target-document request yields a None message with no text, which
            // StartWorkflow treats as a reason to stop.
            if (!await RequestSollBeleg(keepPreviousSollBeleg))
                return new BelegErfasungResultMessage(ValidationMessageType.None, null, false);

            // The base workflow runs only after the target document is settled, and before the
            // position capture in ProcessWorkflow.
            await base.StartWorkflow();

            var resultMessage = await ProcessWorkflow();
            if (resultMessage?.Type == ValidationMessageType.Success)
                new MdeBaseViewModel().ShowSuccess(resultMessage.Message);

            return resultMessage;
        }
        
        /// <summary>
        /// Lets the user search and pick a target document, then loads it in full; returns false
        /// when none is picked or it cannot be loaded.
        /// </summary>
        protected virtual async Task<bool> RequestZiellisteId() {
            DataTemplate itemTemplate = Application.Current.Resources["SollBeleg"] as DataTemplate;
            var searchCaption = !string.IsNullOrWhiteSpace(MdeBelegart.LabelCaptionSearchField)
                ? _settingsService.GetTranslation(MdeBelegart.LabelCaptionSearchField)
                : AppResources.CaptionBeleg;

            var viewModel = new SelectItemBaseViewModel<MdeBelegListItem>(_navigation, itemTemplate) {
                Title = _settingsService.GetTranslation(MdeBelegart.Bezeichnung),
                SearchCaption = searchCaption,
                IsPullToRefreshEnabled = true,
                GetExpression = async () => await new MdeBelegDataProvider(_navigation)
                    .GetSollbelege(MdeBelegart, _settingsService.MdeUser.UserName, true)
            };

            // Free-text fields match as case-insensitive substrings, but the three IDs must match
            // the whole filter. For example, filter "12" finds Feld1 "A120" but finds
            // ReferenzBelID only when it is exactly 12. Null fields count as empty strings.
            viewModel.FilterExpression = () => {
                try {
                    return string.IsNullOrWhiteSpace(viewModel.Filter)
                        ? viewModel.Data
                        : viewModel.Data.Where(b =>
                                 (b.Feld1 ?? "").ToLower().Contains(viewModel.Filter.ToLower()) ||
                                 (b.Feld2 ?? "").ToLower().Contains(viewModel.Filter.ToLower()) ||
                                 (b.Feld3 ?? "").ToLower().Contains(viewModel.Filter.ToLower()) ||
                                 (b.Feld4 ?? "").ToLower().Contains(viewModel.Filter.ToLower()) ||
                                 (b.Feld5 ?? "").ToLower().Contains(viewModel.Filter.ToLower()) ||
                                 b.ReferenzBelID.ToString().ToLower() == viewModel.Filter.ToLower() ||
                                 b.ReferenzVorID.ToString().ToLower() == viewModel.Filter.ToLower() ||
                                 b.MdeBelID.ToString().ToLower() == viewModel.Filter.ToLower())
                        ;
                } catch (Exception ex) {
                    // If filtering throws, the error is shown and the unfiltered list is returned,
                    // so the search page keeps showing data.
                    new MdeBaseViewModel(_navigation).ShowError(ex.Message);
                    return viewModel.Data;
                }
            };

            // autoReturnIfOneDataRecord is false, so a list with one document still waits for the
            // user's choice.
            var sollBelegItem = await _navigation
                .NavigateToListSearchable<MdeBelegListItem>(viewModel, autoReturnIfOneDataRecord: false);
            if (sollBelegItem == null) return false;

            var sollBeleg = await new MdeBelegDataProvider(_navigation)
                .GetSollBeleg(sollBelegItem.SessionID, sollBelegItem.MachineID, sollBelegItem.MdeBelID);

            if (sollBeleg == null) return false;
            SollBeleg = sollBeleg;

            foreach (var pos in SollBeleg.Positionen) {
                // Positions without a storage place take their origin place. For example,
                // LagerPlatzID 0 with HerkunftsLPKennung 7 becomes 7. A null origin compares as
                // not greater than zero, so that position stays at 0.
                if (pos.LagerPlatzID == 0 && pos.HerkunftsLPKennung > 0) {
                    pos.LagerPlatzID = pos.HerkunftsLPKennung.GetValueOrDefault();
                }
            }

            return true;
        }

        /// <summary>
        /// Unlike the constructor, this checks the document type's configured MengeArt, not the
        /// current Mengenart, so a type left undefined is reset to item quantities on every
        /// re-initialisation.
        /// </summary>
        protected override void InitBeleg() {
            base.InitBeleg();
            if (MdeBelegart.MengeArt == (int)ArtikelMengenart.hmaLSMMNichtDefiniert)
                Mengenart = ArtikelMengenart.hmaLSMMSachmengen;
        }

        /// <summary>
        /// Clearing is the same as re-initialising the document, so each round starts from a fresh
        /// document.
        /// </summary>
        private void Clear() => InitBeleg();

        private async Task<BelegErfasungResultMessage> ProcessWorkflow() {
            Clear();
            // The second title line shows the target document's reference number, and falls back
            // to the user name when there is no target document or its reference is blank.
            var title2 = SollBeleg != null ? SollBeleg.Referenznummer : "";
            var vm = new PositionErfassungViewModel(_navigation, this) {
                TitleCaption1 = _settingsService.GetTranslation(MdeBelegart.Bezeichnung),
                TitleCaption2 = !string.IsNullOrWhiteSpace(title2) ? title2 : _settingsService.MdeUser.UserName
            };

            // Header info is requested before positions, on the same view model, so positions are
            // captured against the header the user just entered.
            await RequestMdeBelegKopfInfo(vm);

            var resultMessage = await RequestPositionen(vm);

            return resultMessage;
        }
    }
}
