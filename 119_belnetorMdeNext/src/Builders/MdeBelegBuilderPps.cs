/*
 * Drives the capture of PPS documents tied to a FaBeleg. The constructor and InitBeleg fix the
 * quantity kind, and InitValidators builds a validator chain whose members depend on the sign of
 * Bestandswirkung and on whether the type is a target-document type. StartWorkflow loops over
 * Restart, which requests a SollBeleg, runs the base workflow and then ProcessWorkflow.
 * ProcessWorkflow resets the FaBeleg and document, resolves the FaBeleg again, titles the capture
 * view model and requests header info and positions. SuggestNextPosition and InitMdebelegPosition
 * prefill positions from the FaBeleg; FaBeleg, SollBeleg and MdeBeleg are shared state across
 * these calls.
 */
#nullable enable
using belnetor.Extensions.Data.FromSage;
using belnetor.Mde.Next.Behaviors;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Validators;
using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Views;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace belnetor.Mde.Next.Builders
{
    using static Constants;
    using static MdePositionsType;
    using static AppResources;

    public class MdeBelegBuilderPps : MdeBelegBuilderBase
    {
        public MdeBelegBuilderPps(Xamarin.Forms.INavigation navigation, MdeBelegartenItem belegart)
            : base(navigation, belegart) 
        {
            // The base class may have chosen the "not of business interest" quantity kind; PPS
            // positions then fall back to Abbuchung instead.
            if (Mengenart == ArtikelMengenart.ArtikelMengenartNichteVonBetriebswirtschaftlichemInteresse)
                Mengenart = ArtikelMengenart.ArtikelMengeartAbbuchung;
        }

        protected override void InitValidators()
        {
            base.InitValidators();

            Validator
                .AddValidator(new FaBelegNotBeendetEingelastetValidator())
                .AddValidator(new ArtikelInFaValidator())
                .AddValidator(new ActiveLagerplatzValidator());
            
            // A positive Bestandswirkung checks the target storage location against the forbidden
            // list, while zero or negative checks the plain location.
            if (MdeBelegart!.Bestandswirkung > 0)
            {
                Validator.AddValidator(new VerboteneZielLagerortValidator());
            }
            else
                Validator.AddValidator(new VerboteneLagerortValidator());

            Validator
                .AddValidator(new SperrLagerOrtValidator())
                .AddValidator(new SperrLagerplatzValidator())
                .AddValidator(new ArtikelAktivValidator())
                .AddValidator(new ArtikelLagerfuerungValidator())
                .AddValidator(new ArtikelInRessourceValidator())
                .AddValidator(new PaletteAktivValidator())
                .AddValidator(new PaletteBestandValidator())
                .AddValidator(new PaletteFreigabeStatusValidators())
                .AddValidator(new PaletteTmpGesscannetValidator())
                .AddValidator(new PalettePosSingletoneValidator())
                .AddValidator("Menge", new MengeInputZeroValidator());

            // A Bestandswirkung of exactly zero registers neither rest-quantity validator, so no
            // FaBeleg rest limit applies to such types.
            if (MdeBelegart!.Bestandswirkung > 0)
            {
                Validator.AddValidator("Menge", new PpsMengeGreaterThanRestFaValidator());
            }
            else if (MdeBelegart!.Bestandswirkung < 0)
            {
                Validator.AddValidator(new PpsMengeGreaterThanRestValidator());
            }

            Validator
                .AddValidator(new MengeSuggestedValidator())
                .AddValidator(new MengeGreaterThanLagerbestandValidator())
                .AddValidator(new MengeGreaterThanSollPosRestValidator())
                .AddValidator(new ChargeRestlaufzeitValidator())
                .AddValidator(new ChargeFreigabeStatusValidator())
                .AddValidator(new SollChargeValidator())
                .AddValidator(new ChargeBestandValidator())
                .AddValidator(new SollSeriennummerValidator())
                .AddValidator(new ArtikelInAktiveValidator());

            // Positions are only checked against a SollBeleg when the document type is a
            // target-document type.
            if (MdeBelegart.IstSollBelegBool)
            {
                Validator.AddValidator(new ArtikelInSollBelegValidator());
            }

            Validator
                .AddValidator(new MdeBelPosLagerplatzNotNullValidator());
        }

        public override async Task StartWorkflow()
        {
            try
            {
                var result = await Restart(false);

                // Each round runs again only if it ended in Success and multi-document mode is on.
                // A cancelled or failed round returns Information, which ends the loop, and
                // AutoSaved from the last round decides whether the previous SollBeleg is kept.
                while (result != null && result.Type == ValidationMessageType.Success
                    && MdeBelegart!.MultiBelegModus != MultiBelegMode.None)
                {
                    result = await Restart(result.AutoSaved);
                }

                // The page is popped once after the loop ends. If an exception escapes, the error
                // is shown instead and the page stays open.
                await _navigation.PopAsync();
            }
            catch (Exception ex)
            {
                new MdeBaseViewModel(_navigation).ShowError(ex.Message);
            }
        }

        private async Task<BelegErfasungResultMessage?> Restart(bool keepPreviousSollBeleg)
        {
            // A declined SollBeleg request yields an Information result with no message, which
            // ends the loop in StartWorkflow.
            if (!await RequestSollBeleg(keepPreviousSollBeleg))
                return new BelegErfasungResultMessage(ValidationMessageType.Information, null, false);

            await base.StartWorkflow();

            var result = await ProcessWorkflow();
            // The success message is shown here, per round, before StartWorkflow decides whether
            // to loop again.
            if (result != null && result.Type == ValidationMessageType.Success)
                new MdeBaseViewModel().ShowSuccess(result.Message);

            return result;
        }

        protected override void InitBeleg()
        {
            base.InitBeleg();

            // A MengeArt of -1 on the document type also forces Abbuchung, and this is applied
            // after the base initialisation has run.
            if (MdeBelegart!.MengeArt == -1)
                Mengenart = ArtikelMengenart.ArtikelMengeartAbbuchung;
        }

        private void Clear()
        {
            // The FaBeleg is cleared before InitBeleg, so each round must resolve it again.
            FaBeleg = null;

            InitBeleg();
        }

        private async Task<BelegErfasungResultMessage?> ProcessWorkflow()
        {
            // The clone keeps the previous document's FaBelID available after Clear resets the
            // state.
            MdeBeleg? lastBeleg = MdeBeleg?.Clone();
            Clear();

            // In KeepFertigungsauftrag mode with a previous FaBelID above 0, that id is reused and
            // loaded directly, so no selection page appears.
            if (MdeBelegart!.MultiBelegModus == MultiBelegMode.KeepFertigungsauftrag
                && lastBeleg?.FaBelID > 0)
            {
                MdeBeleg!.FaBelID = lastBeleg.FaBelID;
                if (MdeBeleg!.FaBelID > 0)
                    FaBeleg = await RequestFaBeleg();
            }
            else if (!MdeBelegart.IstOhneEmpfaengerBool)
            {
                // A numeric DefaultEmpfaenger preselects the FaBeleg. For example, "4711" sets
                // FaBelID to 4711 and it is loaded without a page, while "0" or a non-number
                // leaves FaBelID as it was, so the selection page opens if no id is set.
                if (!string.IsNullOrWhiteSpace(MdeBelegart!.DefaultEmpfaenger))
                    if (int.TryParse(MdeBelegart.DefaultEmpfaenger, out int faBelId) && faBelId > 0)
                        MdeBeleg!.FaBelID = faBelId;

                FaBeleg = await RequestFaBeleg();
                // A null here means the selection was cancelled or loading failed, and the round
                // ends with Information.
                if (FaBeleg == null)
                    return new BelegErfasungResultMessage(ValidationMessageType.Information, null, false);

                // With a SollBeleg present, the matchcode is not overwritten from the FaBeleg.
                if (SollBeleg == null)
                    MdeBeleg!.Matchcode = FaBeleg?.Matchcode;
                MdeBeleg!.FaBelID = FaBeleg?.BelId;
            }
            else
            {
                // Without a recipient, the SollBeleg's FaBelID is taken only when the document's
                // FaBelID is exactly 0.
                if (SollBeleg?.FaBelID > 0 && MdeBeleg!.FaBelID == 0)
                {
                    MdeBeleg!.FaBelID = SollBeleg.FaBelID;
                }
            }

            // Blank parts are dropped before joining. For example, FaBelID 123 with an empty
            // Matchcode gives "123" with no separator. Later assignments override this title: the
            // SollBeleg title first, then the FaBeleg title.
            var title = string.Join(AppResources.TrennzeichenPunkt, new string?[] { MdeBeleg!.FaBelID.ToString(), MdeBeleg!.Matchcode }.Where(a => !string.IsNullOrWhiteSpace(a)).ToArray());

            if (SollBeleg != null)
            {
                // Only the text before the first ";" is used. For example, "A100;2" becomes
                // "A100".
                var sollbelegnummer = SollBeleg.Referenznummer.Contains(";") ? SollBeleg.Referenznummer.Substring(0, SollBeleg.Referenznummer.IndexOf(";")) : SollBeleg.Referenznummer;
                title = string.Join(AppResources.TrennzeichenPunkt, new string?[] { sollbelegnummer, SollBeleg.Matchcode }.Where(a => !string.IsNullOrWhiteSpace(a)).ToArray());
            }

            if (FaBeleg != null)
            {
                title = string.Join(AppResources.TrennzeichenPunkt, new string?[] { FaBeleg.BelId.ToString(), FaBeleg.Matchcode }.Where(a => !string.IsNullOrWhiteSpace(a)).ToArray());
            }

            var model = new PositionErfassungViewModel(_navigation, this)
            {
                TitleCaption1 = _settingsService.GetTranslation(MdeBelegart!.Bezeichnung)!,
                TitleCaption2 = !string.IsNullOrWhiteSpace(title) ? title : _settingsService.MdeUser!.UserName
            };

            // Header info is requested before positions, and the positions result becomes this
            // round's result in Restart.
            await RequestMdeBelegKopfInfo(model);

            var belegErfasungResult = await RequestPositionen(model);
            return belegErfasungResult;
        }

        private async Task<FaBelegItem?> RequestFaBeleg()
        {
            try
            {
                FaBelegItem? faBeleg;

                // A known FaBelID is loaded through the provider. Otherwise a selection page is
                // pushed, and its ClosedTask supplies the result.
                if (MdeBeleg!.FaBelID > 0)
                {
                    var faProvider = new FaBelegeDataProvider(_navigation);
                    faBeleg = await faProvider.Get(MdeBeleg!.FaBelID!.GetValueOrDefault());
                }
                else
                {
                    var viewModel = new FaViewModel(_navigation, this, MdeBelegart!.GetProperty<short>(MdeBelegartEigenschaft.FaAuswahlBySSCC) != 0)
                    {
                        Title = _settingsService.GetTranslation(MdeBelegart!.Bezeichnung)!
                    };

                    await _navigation.PushAsync(new FaSelectPage(viewModel));
                    // The "as" cast turns any other close result, such as a cancel, into null.
                    faBeleg = await viewModel.ClosedTask as FaBelegItem;
                }

                // The storage place is found by searching its PlatzID as text. If nothing is
                // found, LagerplatzItem is left unchanged.
                if (faBeleg?.PlatzID > 0)
                {
                    var plProvider = new LagerplatzDataProvider(_navigation);
                    var lagerplatz = await plProvider.SearchAsync(0, 0, faBeleg.PlatzID.ToString(), false);

                    if (lagerplatz != null)
                        faBeleg.LagerplatzItem = lagerplatz;
                }

                return faBeleg;
            }
            catch (Exception ex)
            {
                // Errors are shown and swallowed, and the null return makes ProcessWorkflow end
                // the round with Information.
                new MdeBaseViewModel(_navigation).ShowError(ex.Message);
            }

            return null;
        }

        public override async Task<MdeBelegPosition> SuggestNextPosition(SuggestPositionBehavior suggestPositionBehavior)
        {
            // The start time has its milliseconds stripped, and the quantity kind is always
            // Abbuchung here regardless of Mengenart.
            var mdePos = new MdeBelegPosition()
            {
                Parent = MdeBeleg,
                MdeErfassungBeginn = DateTime.Now.StripMilliseconds(),
                MengeArt = ArtikelMengenart.ArtikelMengeartAbbuchung
            };
            mdePos.UserDefinedFields = belnetor.Extensions.Data.UserDefinedFieldsProvider.GetUserDefinedFields(_settingsService.LocalConnection, null, mdePos.UserDefinedFieldsClassName);

            // With a SollBeleg, the base suggestion is used and the position built above is
            // discarded.
            if (SollBeleg != null)
                return await base.SuggestNextPosition(suggestPositionBehavior);

            // When AuftragsAuswahlBySSCC is 0, only a storage place is suggested, with no article
            // from the FaBeleg.
            if (MdeBelegart!.GetProperty<short>(MdeBelegartEigenschaft.AuftragsAuswahlBySSCC) == 0)
            {
                var suggestedLp = await SuggestLagerplatz(mdePos);
                if (suggestedLp != null)
                    mdePos.SetLagerplatz(suggestedLp);

                return mdePos;
            }

            if (this.FaBeleg == null)
                return mdePos;

            // The limit counts flattened positions whose PosType is in PosTypesArtVeInv and whose
            // MdeBelPosStID is null or 0. For example, with a maximum of 1 and one such position,
            // the returned position stays without an article.
            if (MdeBelegart.MaxAnzahlPositionen <= MdeBeleg!.PositionenFlattern().Where(a => Constants.PosTypesArtVeInv.Contains(a.PosType) && a.MdeBelPosStID.GetValueOrDefault() == 0).Count())
                return mdePos;

            if (MdeBelegart.Bestandswirkung < 0)
            {
                // Withdrawals take the first FaBeleg position with RessourceTyp "MA" whose
                // Materialteileart is not "IT".
                var faPos = FaBeleg.Positions.Find(p => p.RessourceTyp == "MA" && p.Materialteileart != "IT");
                if (faPos == null) return mdePos;
                // A missing Fertigungmenge counts as 0. For example, Fertigungmenge 10 with an
                // actual quantity of 10 gives no prefill.
                if (faPos.Fertigungmenge.GetValueOrDefault() <= await MengenVorschlagHandlerPps.GetFaPositionIstMenge(faPos))
                    return mdePos;

                var artItem = await new ArtikelDataProvider(_navigation).Get(faPos.RessourceNummer!, true);
                var artVariant = artItem!.Varianten.First(v => v.AuspraegungID == faPos.AuspraegungID);

                mdePos.SetArtikel(artItem, artVariant, Mengenart);
                mdePos.FaBelegPosition = faPos;

                if (faPos.PlatzID != null)
                {
                    // The storage place from the FaBeleg position is applied only when storage
                    // suggestions are enabled for the type.
                    if (MdeBelegart.VorschlagLagerplatzBool)
                    {
                        var lp = await new LagerplatzDataProvider(_navigation).Get(faPos.PlatzID.GetValueOrDefault());
                        if (lp != null)
                            mdePos.SetLagerplatz(lp);
                    }
                }
            }
            else
            {
                // For zero or positive Bestandswirkung, the FaBeleg's own article and variant are
                // suggested instead of a material position.
                var artItem = await new ArtikelDataProvider(_navigation).Get(this.FaBeleg.Artikelnummer, true);
                var artVariant = artItem!.Varianten.First(v => v.AuspraegungID == this.FaBeleg.AuspraegungId);
                
                // When NurArtikelSplitten is -1, a split article may replace the article, and the
                // lookup is labelled with the FaBeleg title. A null lookup keeps the original
                // article.
                if (this.MdeBelegart.GetProperty<short>(MdeBelegartEigenschaft.NurArtikelSplitten) == -1)
                {
                    var title = "";
                    if (this.FaBeleg != null)
                        title = string.Join(AppResources.TrennzeichenPunkt, new string?[] { this.FaBeleg.BelId.ToString(), this.FaBeleg.Matchcode }.Where(a => !string.IsNullOrWhiteSpace(a)).ToArray());
                    var splitArt = await new ArtikelDataProvider(_navigation).LookupSplit(artItem!.Artikelnummer, artVariant.AuspraegungID, title!);
                    if (splitArt != null)
                    {
                        artItem = splitArt.Item1;
                        artVariant = splitArt.Item2;
                    }
                }

                mdePos.SetArtikel(artItem, artVariant, Mengenart);

                if (MdeBelegart.VorschlagLagerplatzBool)
                {
                    // The suggested place is stored on the FaBeleg, so it carries over to later
                    // suggestions. If none is stored, the place is loaded by the FaBeleg's
                    // PlatzID.
                    var suggestedLp = await SuggestLagerplatz(mdePos);
                    if (suggestedLp != null)
                        this.FaBeleg.LagerplatzItem = suggestedLp;

                    if (this.FaBeleg.PlatzID > 0 && this.FaBeleg.LagerplatzItem == null)
                    {
                        var lp = await new LagerplatzDataProvider(_navigation).Get(this.FaBeleg.PlatzID);
                        this.FaBeleg.LagerplatzItem = lp;
                    }

                    // This may pass a null place when neither the suggestion nor the PlatzID
                    // lookup found one.
                    mdePos.SetLagerplatz(this.FaBeleg.LagerplatzItem);
                }
            }

            return mdePos;
        }

        public override async Task<MdeBelegPosition?> InitMdebelegPosition(ArtikelItem? artItem, ArtikelVariantenItem artVariant, LagerplaetzeItem? lagerPlatzItem, MdeBelegPosition? suggestedSollPos)
        {
            var pos = await base.InitMdebelegPosition(artItem, artVariant, lagerPlatzItem, suggestedSollPos);

            // Positions already linked to a SollBeleg position are returned as they are, and only
            // the others are linked to a FaBeleg position.
            if (pos!.SollBelegPosition != null)
                return pos;

            AssignFaBelegPosition(pos);

            return pos;
        }
    }
}
