/*
 * Runs the capture workflow for special documents (IstSonderBelegBool). It registers validators
 * for storage places, articles, pallets, quantities, charges and serial numbers, then runs capture
 * cycles. StartWorkflow calls Restart repeatedly. Each Restart may reset the document, asks for a
 * target document through RequestSollBeleg and runs the base workflow. It then calls
 * ProcessWorkflow, which builds a position capture view model and requests header info before
 * positions. Cycles repeat only while each result is a success and MultiBelegModus is not Aus;
 * after that the page is popped.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using belnetor.Extensions.Data;
using belnetor.Extensions.Data.FromSage;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Tools;
using belnetor.Mde.Next.Validators;
using belnetor.Mde.Next.ViewModels;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Builders
{
    public class MdeBelegBuilderSonder : MdeBelegBuilderBase
    {
        public MdeBelegBuilderSonder(INavigation navigation, MdeBelegartenItem belegart) : base(navigation, belegart)
        {
            // The enum is cast to int because -1 is not a named member. A Mengenart holding -1 is
            // replaced with ArtikelMengenart.Null.
            if ((int)Mengenart == -1) { Mengenart = ArtikelMengenart.Null; }
        }

        protected override void InitValidators()
        {
            base.InitValidators();

            Validator.AddValidator<LagerplaetzeItem>(new ActiveLagerplatzValidator());
            // A positive Bestandswirkung checks forbidden target storage locations. Zero or
            // negative checks forbidden storage locations instead, so exactly one of the two is
            // registered.
            if (MdeBelegart.Bestandswirkung > 0) { Validator.AddValidator<LagerplaetzeItem>(new VerboteneZielLagerortValidator()); }
            else { Validator.AddValidator<LagerplaetzeItem>(new VerboteneLagerortValidator()); }
            Validator.AddValidator<LagerplaetzeItem>(new SperrLagerOrtValidator());
            Validator.AddValidator<LagerplaetzeItem>(new SperrLagerplatzValidator());
            Validator.AddValidator<ArtikelItem>(new ArtikelAktivValidator());
            Validator.AddValidator<ArtikelItem>(new ArtikelLagerfuerungValidator());
            Validator.AddValidator<PalettenItem>(new PaletteAktivValidator());
            Validator.AddValidator<PalettenItem>(new PaletteBestandValidator());
            Validator.AddValidator<PalettenItem>(new PaletteFreigabeStatusValidators());
            Validator.AddValidator<PalettenItem>(new PaletteTmpGesscannetValidator());
            Validator.AddValidator<PalettenPosItem>(new PalettePosSingletoneValidator());
            Validator.AddValidator<decimal?>("Menge", new MengeInputZeroValidator());
            Validator.AddValidator(new MengeSuggestedValidator());
            Validator.AddValidator(new MengeGreaterThanLagerbestandValidator());
            Validator.AddValidator(new MengeGreaterThanSollPosRestValidator());
            Validator.AddValidator(new ChargeRestlaufzeitValidator());
            Validator.AddValidator(new ChargeFreigabeStatusValidator());
            Validator.AddValidator(new SollChargeValidator());
            Validator.AddValidator(new ChargeBestandValidator());
            Validator.AddValidator(new SollSeriennummerValidator());
            Validator.AddValidator<ArtikelItem>(new ArtikelInAktiveValidator());
            // The article-in-target-document check is added only when the document type is a
            // target-document type or the online production mode works with a target document.
            if (MdeBelegart.IstSollBelegBool || MdeBelegart.OnlineProduktionModus == OnlineProduktionModus.OnlineMitSollBeleg || MdeBelegart.OnlineProduktionModus == OnlineProduktionModus.OnlineMitSollBelegAuswahl)
            {
                Validator.AddValidator(new ArtikelInSollBelegValidator());
            }
            Validator.AddValidator<MdeBelegPosition>(new MdeBelPosLagerplatzNotNullValidator());
        }
        public override async Task StartWorkflow()
        {
            try
            {
                var resultIitem = await Restart(false);
                // A null result, a non-success result or MultiBelegModus Aus ends the loop. With
                // Aus there is exactly one cycle. AutoSaved of the last result decides whether the
                // next cycle keeps the previous target document.
                while (resultIitem != null && resultIitem.Type == ValidationMessageType.Success && MdeBelegart.MultiBelegModus != MultiBelegMode.Aus)
                {
                    resultIitem = await Restart(resultIitem.AutoSaved);
                }

                // This is reached only when the loop ends normally. If an exception is thrown, the
                // error is shown and the page stays open.
                await _navigation.PopAsync();
            }
            catch (Exception ex)
            {
                new MdeBaseViewModel(_navigation).ShowError(ex.Message);
            }
        }
        private async Task<BelegErfasungResultMessage> Restart(bool keepPreviousSollBeleg)
        {
            // The document is kept only when keepPreviousSollBeleg is true and the mode is
            // NonOnline. For example, after an auto-saved cycle in NonOnline mode no reset happens
            // here; any online mode always resets.
            if (!keepPreviousSollBeleg || MdeBelegart.OnlineProduktionModus != OnlineProduktionModus.NonOnline) { InitBeleg(); }
            if (await RequestSollBeleg(keepPreviousSollBeleg) == false)
            {
                // When no target document is obtained, a new result message is returned instead of
                // null, and no capture runs.
                return new BelegErfasungResultMessage();
            }

            await base.StartWorkflow();
            // Clearing inside ProcessWorkflow is requested only in NonOnline mode.
            var resultItem = await ProcessWorkflow(MdeBelegart.OnlineProduktionModus == OnlineProduktionModus.NonOnline);

            if (resultItem != null && resultItem.Type == ValidationMessageType.Success)
            {
                new MdeBaseViewModel().ShowSuccess(resultItem.Message);
            }

            return resultItem;
        }
        #region private methods

        /// <summary>
        /// Shows a pull-to-refresh searchable list of target documents loaded for the current user,
        /// then loads the full chosen document. Returns false if nothing is chosen or the load
        /// yields null; on true, SollBeleg is set.
        /// </summary>
        protected virtual async Task<bool> RequestZiellisteId()
        {
            var itemTemplate = Application.Current.Resources["SollBeleg"] as DataTemplate;
            var searchCaption = !string.IsNullOrWhiteSpace(MdeBelegart.LabelCaptionSearchField) ? _settingsService.GetTranslation(MdeBelegart.LabelCaptionSearchField) : AppResources.CaptionBeleg;

            var viewModel = new SelectItemBaseViewModel<MdeBelegListItem>(_navigation, itemTemplate)
            {
                Title = _settingsService.GetTranslation(MdeBelegart.Bezeichnung),
                SearchCaption = searchCaption,
                IsPullToRefreshEnabled = true,
                GetExpression = async () => await new MdeBelegDataProvider(_navigation).GetSollbelege(MdeBelegart, _settingsService.MdeUser.UserName, true)
            };
            // A blank filter returns all data. Otherwise Feld1 to Feld5 match by case-insensitive
            // substring, with null treated as empty, while the three IDs must equal the filter
            // exactly. For example, filter "12" matches Feld2 "A123", but matches MdeBelID only
            // when it is 12.
            viewModel.FilterExpression = () =>
            {
                try
                {
                    if (string.IsNullOrWhiteSpace(viewModel.Filter))
                    {
                        return viewModel.Data;
                    }

                    return viewModel.Data.Where(b =>
                        (b.Feld1 ?? "").ToLower().Contains(viewModel.Filter.ToLower()) ||
                        (b.Feld2 ?? "").ToLower().Contains(viewModel.Filter.ToLower()) ||
                        (b.Feld3 ?? "").ToLower().Contains(viewModel.Filter.ToLower()) ||
                        (b.Feld4 ?? "").ToLower().Contains(viewModel.Filter.ToLower()) ||
                        (b.Feld5 ?? "").ToLower().Contains(viewModel.Filter.ToLower()) ||
                        (b.ReferenzBelID.ToString().ToLower().Equals(viewModel.Filter.ToLower())) ||
                        (b.ReferenzVorID.ToString().ToLower().Equals(viewModel.Filter.ToLower())) ||
                        (b.MdeBelID.ToString().ToLower().Equals(viewModel.Filter.ToLower())));

                }
                catch (Exception ex)
                {
                    // After showing the error, the unfiltered data is returned so the list still
                    // shows items.
                    new MdeBaseViewModel(_navigation).ShowError(ex.Message);
                    return viewModel.Data;
                }
            };

            var sollBelegItem = await _navigation.NavigateToListSearchable(viewModel);
            if (sollBelegItem == null) { return false; }
            var sollBeleg = await new MdeBelegDataProvider(_navigation).GetSollBeleg(sollBelegItem.SessionID, sollBelegItem.MachineID, sollBelegItem.MdeBelID);

            if (sollBeleg == null) { return false; }
            SollBeleg = sollBeleg;

            foreach (MdeBelegPosition pos in SollBeleg.Positionen)
            {
                // A position without a storage place (0) takes its positive origin place. For
                // example, LagerPlatzID 0 with HerkunftsLPKennung 57 becomes 57; the "?? 0" is
                // only reached for non-null values.
                if (pos.LagerPlatzID == 0 && pos.HerkunftsLPKennung > 0)
                {
                    pos.LagerPlatzID = pos.HerkunftsLPKennung ?? 0;
                }
            }


            return true;
        }
        protected override void InitBeleg()
        {
            base.InitBeleg();
            // Unlike the constructor, a MengeArt of -1 on the document type yields NotUsed after
            // each reset.
            if (MdeBelegart.MengeArt == -1) { Mengenart = ArtikelMengenart.NotUsed; }
        }
        private void Clear()
        {
            InitBeleg();
        }

        private async Task<BelegErfasungResultMessage> ProcessWorkflow(bool clear = true)
        {
            if (clear) { Clear(); }

            // The second title uses the target document's reference number, and the user name when
            // there is none or it is blank.
            var title2 = SollBeleg?.Referenznummer ?? "";
            var vm = new PositionErfassungViewModel(_navigation, this)
            {
                TitleCaption1 = _settingsService.GetTranslation(MdeBelegart.Bezeichnung),
                TitleCaption2 = !string.IsNullOrWhiteSpace(title2) ? title2 : _settingsService.MdeUser.UserName,
            };

            await RequestMdeBelegKopfInfo(vm);
            return await RequestPositionen(vm);
        }

        #endregion

    }
}
