/*
 * Drives a capture workflow for one document type. It registers the position validators, fixes the
 * quantity kind, and repeatedly runs rounds until multi-document mode or the user ends them. In
 * each round, StartWorkflow calls Restart, which calls RequestSollBeleg and then ProcessWorkflow.
 * ProcessWorkflow resets the document, carries over or requests the recipient, then passes a
 * PositionErfassungViewModel to RequestMdeBelegKopfInfo and RequestPositionen. VorgangItem and
 * MdeBeleg are shared state that these steps overwrite in turn.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using belnetor.Extensions.Data.FromSage;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Validators;
using belnetor.Mde.Next.Views;

using Xamarin.Essentials;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Builders
{
    public class MdeBelegBuilderAbf : MdeBelegBuilderBase
    {
        /// <summary>
        /// Holds the most recent selection from RequestEmpfaenger. It is overwritten both by the
        /// online path of RequestSollBeleg and by ProcessWorkflow, and is null when no selection
        /// page was shown.
        /// </summary>
        public VorgangItem VorgangItem { get; set; }

        /// <summary>
        /// Joins only the non-blank parts with the separator resource. For example, reference
        /// "4711", a blank matchcode and recipient "K100" give "4711", the separator, then "K100".
        /// Without a SollBeleg, only the document's own matchcode and recipient are used.
        /// </summary>
        public string Title2
        {
            get
            {
                if (SollBeleg != null)
                {
                    return string.Join(AppResources.TrennzeichenPunkt, new List<string>() { SollBeleg.Referenznummer, SollBeleg.Matchcode, SollBeleg.Empfaenger }.Where(a => !string.IsNullOrWhiteSpace(a)).ToArray());
                }
                else
                {
                    return string.Join(AppResources.TrennzeichenPunkt, new List<string>() { MdeBeleg.Matchcode, MdeBeleg.Empfaenger }.Where(a => !string.IsNullOrWhiteSpace(a)).ToArray());
                }
            }
        }

        public MdeBelegBuilderAbf(INavigation navigation, MdeBelegartenItem belegart) : base(navigation, belegart)
        {

        }

        /// <summary>
        /// Adds to the base validators. The forbidden-location check depends on Bestandswirkung: a
        /// positive value uses the target-location variant, while zero or negative uses the plain
        /// one. Only the zero-quantity check is registered under the "Menge" key. The
        /// article-in-target-document check is added only for target-document types.
        /// </summary>
        protected override void InitValidators()
        {
            base.InitValidators();

            Validator.AddValidator(new ActiveLagerplatzValidator());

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
            Validator.AddValidator(new PaletteAktivValidator());
            Validator.AddValidator(new PaletteBestandValidator());
            Validator.AddValidator(new PaletteFreigabeStatusValidators());
            Validator.AddValidator(new PaletteTmpGesscannetValidator());
            Validator.AddValidator(new PalettePosSingletoneValidator());

            Validator.AddValidator("Menge", new MengeInputZeroValidator());

            Validator.AddValidator(new MengeSuggestedValidator());
            Validator.AddValidator(new MengeGreaterThanLagerbestandValidator());
            Validator.AddValidator(new MengeGreaterThanSollPosRestValidator());

            Validator.AddValidator(new ChargeRestlaufzeitValidator());
            Validator.AddValidator(new ChargeFreigabeStatusValidator());

            Validator.AddValidator(new SollChargeValidator());
            Validator.AddValidator(new ChargeBestandValidator());
            Validator.AddValidator(new SollSeriennummerValidator());

            Validator.AddValidator(new ArtikelInAktiveValidator());

            if (MdeBelegart.IstSollBelegBool) Validator.AddValidator(new ArtikelInSollBelegValidator());

            Validator.AddValidator(new MdeBelPosLagerplatzNotNullValidator());
        }

        /// <summary>
        /// Errors anywhere in the loop are shown as a message, and the page is then not popped.
        /// </summary>
        public override async Task StartWorkflow()
        {
            try
            {
                var res = await Restart(false);
                // A success continues the loop unless multi-document mode is Aus. A
                // "CanceledByUser" info, which ProcessWorkflow returns when header entry is
                // cancelled, continues only for target-document types. An info without a message,
                // from a missing target document or recipient, ends the loop.
                while ((res?.Type == ValidationMessageType.Success && MdeBelegart.MultiBelegModus != MultiBelegMode.Aus)
                    || (res?.Type == ValidationMessageType.Info && res.Message == "CanceledByUser" && MdeBelegart.MultiBelegModus != MultiBelegMode.Aus && MdeBelegart.IstSollBelegBool))
                {
                    // The previous result's AutoSaved flag decides whether the next round keeps
                    // the previous target document.
                    res = await Restart(res.AutoSaved);
                }

                await _navigation.PopAsync();
            }
            catch (Exception e)
            {
                new MdeBaseViewModel(_navigation).ShowError(e.Message);
            }
        }

        /// <summary>
        /// Mengenart is overwritten only when MengeArt is -1. Purchase types force Kauf and throw
        /// if the base already set Verkauf; all other types get Verkauf.
        /// </summary>
        protected override void InitBeleg()
        {
            base.InitBeleg();

            if (MdeBelegart.MengeArt == -1)
            {
                if (MdeBelegart.IstEKBelegBool)
                {
                    if (Mengenart == ArtikelMengenart.Verkauf) throw new ArgumentOutOfRangeException(AppResources.ErrorInvalidMengeart);

                    Mengenart = ArtikelMengenart.Kauf;
                }
                else
                {
                    Mengenart = ArtikelMengenart.Verkauf;
                }
            }
        }

        /// <summary>
        /// With a local source this defers to the base. Otherwise a recipient is requested and a
        /// target document is generated from it, using the sales flag, Kennzeichen, the VorID and
        /// the day window. It returns false on cancel or when no document comes back.
        /// </summary>
        protected override async Task<bool> RequestSollBeleg(bool keepPreviousSollBeleg)
        {
            if (MdeBelegart.OnlineAbfBelegModus == OnlineAbfBelegModus.LocaleQuelle) return await base.RequestSollBeleg(keepPreviousSollBeleg);

            VorgangItem = await RequestEmpfaenger();

            if (VorgangItem == null) return false;

            var sollBeleg = await new MdeBelegDataProvider(_navigation).GenerateAbfSollBeleg(MdeBelegart.IstVKBelegBool, MdeBelegart.Kennzeichen, VorgangItem.Empfaenger, VorgangItem.VorID, MdeBelegart.OnlineAbfBelegModusTage, false);

            if (sollBeleg == null) return false;

            // A generated document with an empty MdeBelegart is not assigned, yet true is still
            // returned, so the previous SollBeleg stays in use.
            if (!string.IsNullOrEmpty(sollBeleg.MdeBelegart)) SollBeleg = sollBeleg;

            return true;
        }

        private async Task<BelegErfasungResultMessage> Restart(bool keepPreviousSollBeleg)
        {
            MdeBelegPosition lastPos = null;

            // In automatic multi-document mode, the last data position is captured before
            // ProcessWorkflow clears the document, so RequestPositionen can continue from it.
            if (MdeBelegart.MultiBelegModus == MultiBelegMode.Automatisch && SollBeleg != null)
            {
                lastPos = MdeBeleg.PositionenFlattern().LastOrDefault(a => a.PosType == MdePositionsType.Daten);
            }

            var sollBelegResult = await RequestSollBeleg(keepPreviousSollBeleg);

            // An info without a message ends the StartWorkflow loop.
            if (!sollBelegResult) return new BelegErfasungResultMessage(ValidationMessageType.Info);

            var result = await ProcessWorkflow(lastPos, keepPreviousSollBeleg);

            if (result?.Type == ValidationMessageType.Success) new MdeBaseViewModel().ShowSuccess(result.Message);

            return result;
        }

        private void Clear()
        {
            // Reinitialises through the overridden InitBeleg, which also reapplies the
            // quantity-kind rule.
            InitBeleg();
        }

        private async Task<BelegErfasungResultMessage> ProcessWorkflow(MdeBelegPosition lastPos, bool keepPreviousSollBeleg)
        {
            MdeBeleg previousBeleg = null;            

            // The clone is taken before Clear so the previous recipient data is still available
            // after the reset. It is only taken when the target document is kept or the type uses
            // none.
            if ((keepPreviousSollBeleg && SollBeleg != null) || !MdeBelegart.IstSollBelegBool)
            {
                previousBeleg = MdeBeleg?.Clone();
            }

            Clear();

            // In automatic mode, recipient, VorgangID and matchcode are carried over without
            // asking.
            if (MdeBelegart.MultiBelegModus == MultiBelegMode.Automatisch && previousBeleg != null && !string.IsNullOrWhiteSpace(previousBeleg.Empfaenger))
            {
                MdeBeleg.Empfaenger = previousBeleg.Empfaenger;
                MdeBeleg.VorgangID = previousBeleg.VorgangID;
                MdeBeleg.Matchcode = previousBeleg.Matchcode;
            }
            else if (!MdeBelegart.IstOhneEmpfaengerBool)
            {
                // RequestEmpfaenger shows the selection page only when Empfaenger is empty. A
                // preset default recipient therefore skips the page, leaves VorgangItem null and
                // keeps the address fields below unset.
                if (!string.IsNullOrWhiteSpace(MdeBelegart.DefaultEmpfaenger))
                {
                    MdeBeleg.Empfaenger = MdeBelegart.DefaultEmpfaenger;
                }

                VorgangItem = await RequestEmpfaenger();

                // Cancelling the user-field dialog also yields null here, so no selection is
                // copied.
                if (VorgangItem != null)
                {
                    MdeBeleg.VorgangID = VorgangItem?.VorID;
                    MdeBeleg.Empfaenger = VorgangItem?.Empfaenger;
                    MdeBeleg.Matchcode = VorgangItem?.KtoMatchcode;
                    MdeBeleg.A1Anrede = VorgangItem.A1Anrede;
                    MdeBeleg.A1Name1 = VorgangItem.A1Name1;
                    MdeBeleg.A1Name2 = VorgangItem.A1Name2;
                    MdeBeleg.A1Zusatz = VorgangItem.A1Zusatz;
                    MdeBeleg.A1Strasse = VorgangItem.A1Strasse;
                    MdeBeleg.A1PLZ = VorgangItem.A1PLZ;
                    MdeBeleg.A1Ort = VorgangItem.A1Ort;
                    MdeBeleg.A1Land = VorgangItem.A1Land;
                    MdeBeleg.Versandart = VorgangItem.Versandart;
                    MdeBeleg.Lieferbedingung = VorgangItem.Lieferbedingung;
                    MdeBeleg.Projektnummer = VorgangItem.Projektnummer;
                }
            }

            var vm = new PositionErfassungViewModel(_navigation, this)
            {
                TitleCaption1 = _settingsService.GetTranslation(MdeBelegart.Bezeichnung),
                TitleCaption2 = !string.IsNullOrWhiteSpace(Title2) ? Title2 : _settingsService.MdeUser.UserName
            };

            if (!await RequestMdeBelegKopfInfo(vm))
            {
                // Cancels the document and returns the "CanceledByUser" marker that StartWorkflow
                // tests for, with AutoSaved false.
                await vm.MdeBuilder.CancelBeleg(false);

                return new BelegErfasungResultMessage(ValidationMessageType.Info, "CanceledByUser", false);
            }

            return await RequestPositionen(vm, lastPos);
        }

        private async Task<VorgangItem> RequestEmpfaenger()
        {
            VorgangItem result = null;

            // When a recipient is already set, no selection happens and the result stays null; the
            // user-field dialog still follows.
            if (string.IsNullOrEmpty(MdeBeleg.Empfaenger))
            {
                var model = new VorgangViewModel(_navigation, this, MdeBelegart.GetProperty<short>(10085) != 0)
                {
                    Title = _settingsService.GetTranslation(MdeBelegart.Bezeichnung)
                };

                await _navigation.PushAsync(new VorgangSelectPage(model));

                result = (VorgangItem)await model.ClosedTask;
            }

            var ufSrv = new UserFieldsService(_navigation);
            // The fields are edited on a clone and written back only when the dialog is confirmed.
            // Cancelling discards the edits and returns null, even if a recipient was just chosen.
            var ufs = MdeBeleg.UserDefinedFields.Clone();

            if (!await ufSrv.RequestUserFields(UserFieldAnzeigeModus.Eingabe, this, MdeBeleg.UserDefinedFieldsClassName, ufs, null, AppResources.CaptionUserFields, Title2))
            {
                return null;
            }

            MdeBeleg.UserDefinedFields = ufs;

            return result;
        }
    }
}
