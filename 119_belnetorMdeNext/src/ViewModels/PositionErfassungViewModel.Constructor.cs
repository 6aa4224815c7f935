using belnetor.Extensions.Data;
using belnetor.Extensions.Data.FromSage;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Services;
using MvvmHelpers.Commands;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Behaviors;

namespace belnetor.Mde.Next.ViewModels
{
    public partial class PositionErfassungViewModel : MdeBaseViewModel
    {
        public bool MdeUserHandModeLeft => SettingsService.MdeUser?.Handmodus == 1;

        public bool LagerkennungReadonly
        {
            get
            {
                // The location is read-only for pallet positions and for positions already stored
                // in the Beleg.
                if (MdeBelegPosition?.PalettenPosItem != null)
                    return true;
                if (MdeBuilder.MdeBeleg.PositionenFlattern().Contains(MdeBelegPosition))
                    return true;
                return false;
            }
            set => OnPropertyChanged(nameof(LagerkennungReadonly));
        }
        public bool VeNummerReadonly
        {
            get
            {
                if (MdeBelegPosition == null)
                    return false;

#if OTHER_VERSION // no serial-number position type in this version's MdePositionsType
                else if (MdeBelegPosition.PosType == Mde.PosType.Seriennummer)
                    return true;
#endif

                else if (MdeBelegPosition?.ArtikelItem != null
                                && MdeBelegPosition?.Lagerplatz != null
                                && !string.IsNullOrEmpty(VENummer))
                    return true;

                return false;
            }
            set => OnPropertyChanged(nameof(VeNummerReadonly));
        }

        public bool MengeEntryReadonly
        {
            get
            {
                if (MdeBelegPosition == null)
                    return false;

#if OTHER_VERSION // no serial-number position type in this version's MdePositionsType
                else if (MdeBelegPosition.PosType == Mde.PosType.Seriennummer)
                    return true;
#endif

                return false;
            }
            set
            {
                OnPropertyChanged(nameof(MengeEntryReadonly));
            }
        } 

        Queue<UserInputCommand> UserInputCommandQueue { get; set; } = new Queue<UserInputCommand>();
        Stack<MdeBeleg> MdeBelegeStack { get; } = new Stack<MdeBeleg>();

#if OTHER_VERSION // other version: needs members that exist nowhere; nothing calls SollPositionen
        public List<MdeBelegPosition> SollPositionen { get; set; } = new List<MdeBelegPosition>();
#endif

        List<MdeBelegPositionReferenzSn> _serien = new List<MdeBelegPositionReferenzSn>();

        public PositionErfassungViewModel(INavigation navigation, MdeBelegBuilderBase mdeBelegBuilder) : base()
        {
            this.Navigation = navigation;
            SelectLagerPlatzCommand = new AsyncCommand(async () =>
            {
                await SetLagerplatz(MdeBelegPosition, await new LagerplatzDataProvider(Navigation).SearchAsync(manuelCall: true), false);
            });

            SubmitLagerPlatzCommand = new AsyncCommand(async () =>
            {
                await LoadLagerplatz();

                // The photo sequence runs only after a valid location and then goes on to the
                // article input.
#if OTHER_VERSION // photo sequence and process progress of another version (PhotoContent, ColdProcessProgress exist nowhere)
                if (ok)
                {
                    PhotoContent.StartPhotoSequenceIfNecessary(this, PositionPhotoType.AfterStorageLocationInput, MdeBuilder, true,
                        async () => await SubmitInput(this.SelectPosCommand, "Artikel", "Artikel"));
                }
                if (!ok)
                    return;

                ColdProcessProgress.SetProcessStepProgressIfNecessary(DataProcessId.PositionInputLageOrt);
#endif
            });

            SubmitArtikelCommand = new AsyncCommand(async () =>
            {
                var ret = await MdeBuilder.ProcessUserInputEvent(BelegartenUserInputEvents.UserInputArtikel, this.VENummer, MdeBelegPosition);

                RefreshBezeichnungByRequest(ret);
                await HandleArtikelInput();
            });

            SubmitAutoArtikelCommand = new AsyncCommand(async () =>
            {
                var ret = await MdeBuilder.ProcessUserInputEvent(BelegartenUserInputEvents.UserInputArtikel, this.VENummer, MdeBelegPosition);
                RefreshBezeichnungByRequest(ret);
            });

            HandleMengeInputCommand = new AsyncCommand(async () =>
            {
                await SubmitMengeInput().ConfigureAwait(true);
            });

            SaveBelegCommand = new AsyncCommand(async () =>
            {
                await SaveAllPositionsAsync(BelegSaveMode.Saving);
            });

            ShowMdeBelegKopfInfoCommand = new AsyncCommand(async () =>
            {
                var cmd = new MdeBelegKopfInfoCommand(this);
                cmd.Execute(null);
            });

            ShowPositionsCommand = new AsyncCommand(async () =>
            {
                var cmd = new GoToPositionCommand(this);
                await cmd.Execute(PositionSelectionModus.ShowExisting);
            });

            OnlineProduktionStartCommand = new AsyncCommand(async () =>
            {
                await HandleOnlineKommissionierungMode(MdePositionsType.OnlineProduktionStart);
            });

            OnlineProduktionEndeCommand = new AsyncCommand(async () =>
            {
                await AddKommissionierungEnde(null, null, 0, MdePositionsType.OnlineProduktionEnde);
            });

            OnlineKomisionierungCommand = new AsyncCommand(async () =>
            {
                await HandleOnlineKommissionierungMode(MdePositionsType.KommissionierPosition);
            });

            OnlineKomisionierungMasterCommand = new AsyncCommand(async () =>
            {
                var mdePos = MdeBelegPosition;
                bool ok = await MdeBuilder.ValidateEvent(BelegartenSubmitEvents.SubmitArtikelnummer, mdePos.Artikelnummer, mdePos);
            });

            ShowPhotoCommand = new AsyncCommand(async () =>
                        await new ShowPositionPhotoCommand(this, MdeBuilder).Execute(MdeBelegPosition));

            SkipPositionCommand = new AsyncCommand(async () =>
            {
                await SuggestNextPosition(new SuggestPositionBehavior() { SelectBehavior = SuggestPositionType.JustSkip });

                SetFocus?.Invoke(null);
            });

            LeerInventurLagerplatzCommand = new AsyncCommand(async () =>
            {
                // Books the empty inventory location as a serial-number position before opening
                // the serial selection.
                MdeBelegPosition.PosType = MdePositionsType.InventurLeerLagerplatz;
                await AddPosition(MdeBelegPosition);
            });
            DeletePositionCommand = new AsyncCommand(async () =>
            {
                var cmd = new DeletePositionCommand(this);
                await cmd.Execute(MdeBelegPosition);
            });

            ShowPositionInfoCommand = new AsyncCommand(async () =>
            {
                var cmd = new PositionInfoCommand(this);
                await cmd.Execute(null);
            });

            SelectArtikelCommand = new AsyncCommand(async () =>
            {
                // With ArtikelZuLagerplatzModus 0 the article is entered freely; otherwise it is
                // chosen from the stock at the current location.
                if (MdeBuilder.MdeBelegart.ArtikelZuLagerplatzModus.GetValueOrDefault() == 0)
                {
                    // ArtikelZuLagerplatzModus is off...
                    var artVar = await new ArtikelDataProvider(Navigation).LookupAsync(manuelCall: true);
                    if (artVar != null)
                        await Validate(artVar.Item1, artVar.Item2, MdeBelegPosition?.Lagerplatz);
                }
                else
                {                    
                    await HandleArtikelZuLagerplatzModus();
                }
            });

            SelectMengeArtCommand = new AsyncCommand(async () =>
            {
#if OTHER_VERSION // the quantity-kind picker of another version (SubmitInput exists nowhere)
                await this.SubmitInput(this.SelectPosCommand, "MengenArt", "Menge");
#endif
            });

            Mengenart = mdeBelegBuilder.Mengenart;
            MdeBuilder = mdeBelegBuilder;
            // Online picking is offered only for OnlineKommissionierungModus 2 or 4.
            ShowOnlineKomm = (MdeBuilder.MdeBelegart.OnlineKommissionierungModus == 2)
                            || (MdeBuilder.MdeBelegart.OnlineKommissionierungModus == 4);
        }

        public async Task<bool> SetLagerplatz(MdeBelegPosition mdePos, LagerplaetzeItem lp, bool fromArtikel)
        {
            if (lp == null)
                return false;
            bool ignore = false;
            // The same location as already set, or as the origin location on an outgoing Beleg
            // (Bestandswirkung 0), is ignored when the call comes from the article input.
            if (mdePos.Lagerplatz != null && mdePos.Lagerplatz.PlatzID == lp.PlatzID)
                ignore = true;
            if (MdeBuilder.MdeBelegart.Bestandswirkung == 0 && mdePos.HerkunftLagerplatz != null && mdePos.HerkunftLagerplatz.PlatzID == lp.PlatzID)
                ignore = true;

            Kurzbezeichnung = mdePos.Lagerplatz?.Kurzbezeichnung;
            if (ignore && fromArtikel)
                return false;

            // For Bestandswirkung 0 the origin location is set before validating, so the
            // validators and submit events already see it.
            if (MdeBuilder.MdeBelegart.Bestandswirkung == 0)
                mdePos.SetHerkunftLagerplatz(lp);
            var ok = await MdeBuilder.Validator.Validate(lp);
            if (ok)
                ok = await MdeBuilder.Validator.Validate(new Tuple<ArtikelItem, LagerplaetzeItem>(MdeBelegPosition.ArtikelItem, lp));
            if (!ok)
            {
                Kurzbezeichnung = "";
                SetFocus.Invoke(null);
                return false;
            }
            #region check submit Events
            if (!await MdeBuilder.ValidateEvent(BelegartenSubmitEvents.SubmitLagerplatz, lp.PlatzID.ToString(), mdePos))
            {
                Kurzbezeichnung = "";
                SetFocus.Invoke(null);
                return false;
            }

            #endregion

            mdePos.SetLagerplatz(lp);
            Kurzbezeichnung = mdePos.Lagerplatz?.Kurzbezeichnung;

            // Original-Lagerplatz bei Auslagerung setzen:
            if (MdeBuilder.MdeBelegart.Bestandswirkung == 0)
                mdePos.SetHerkunftLagerplatz(lp);

            var isOk = await HandleArtikelZuLagerplatzModus();

            OnPropertyChanged(nameof(LeerInventurLagerplatzVisible));

            SetFocus.Invoke(null);
            return isOk;
        }

        private async Task<bool> HandleLagerPlatzInput()
        {
            var ok = await MdeBuilder.Validator.Validate(MdeBelegPosition.Lagerplatz);
            if (ok)
                ok = await MdeBuilder.Validator.Validate(new Tuple<ArtikelItem, LagerplaetzeItem>(MdeBelegPosition.ArtikelItem, MdeBelegPosition.Lagerplatz));

            if (!ok)
            {
                Devices.Vibrate.InputNotOK();
                SetFocus?.Invoke(null);
                ShowNoSollPosVorschlag = false;
                ShowNoSollPosVorschlagArtikel = false;
                Kurzbezeichnung = null;
                // The invalid location is cleared and focus goes back to the location scanner
                // field so the worker can scan again.
                MdeBelegPosition.Lagerplatz = null;
                SetFocus?.Invoke("scanner_lp_entry");
                return false;
            }
            else
            {
                #region check submit Events
                if (!await MdeBuilder.ValidateEvent(BelegartenSubmitEvents.SubmitLagerplatz, MdeBelegPosition.Lagerplatz.PlatzID.ToString(), MdeBelegPosition))
                {
                    SetFocus?.Invoke("scanner_lp_entry");
                    return false;
                }

                #endregion

                Kurzbezeichnung = MdeBelegPosition.Lagerplatz.Kurzbezeichnung;
                BelegPositionChangeNotification();
            }

            // Once the location is accepted, an article may still be requested for it, depending
            // on ArtikelZuLagerplatzModus.
            return await HandleArtikelZuLagerplatzModus();
        }
        bool _inLpInput = false;
        bool _inartikelInput = false;

        private async Task<bool> HandleArtikelZuLagerplatzModus()
        {
            // Mode 0 means no article prompt after a location, so the location input counts as
            // successful.
            if (MdeBuilder.MdeBelegart.ArtikelZuLagerplatzModus.GetValueOrDefault() == 0)
                return true;

            // if the vonArtikel-position is already set, than do not prompt for more...
            if (MdeBelegPosition.ArtikelItem != null && !string.IsNullOrWhiteSpace(VENummer))
                return true;

            var artBestService = new ArtikelBestandDataProvider(Navigation);
            switch (MdeBuilder.MdeBelegart.ArtikelZuLagerplatzModus)
            {
                case 1:
                    var artVars = await artBestService.RequestArtikelToLagerplatzMultiselect(MdeBelegPosition.LagerPlatzID, MdeBuilder.Mengenart,
                        AppResources.CaptionArtikel + " " + AppResources.CaptionSelect, MdeBelegPosition.Lagerplatz?.Kurzbezeichnung);

                    if (artVars != null && artVars.Count() > 0)
                    {
                        if (artVars.Count() > 1)
                        {
                            // Only the first selected article is handled now; the others are
                            // queued as ArtikelZuLagerplatz commands, each with its own copy of
                            // the location.
                            foreach (var art in artVars.Skip(1))
                            {
                                UserInputCommandQueue.Enqueue(new UserInputCommand()
                                {
                                    UserInputCommandType = UserInputCommandType.ArtikelZuLagerplatzInput,
                                    Artikel = art,
                                    Lagerplatz = MdeBelegPosition.Lagerplatz.Clone()
                                });
                            }
                        }
                        var artVar = artVars.First();
                        // request feedback allways when multipel artikel selected
                        if (!await this.Validate(artVar.Item1, artVar.Item2, MdeBelegPosition.Lagerplatz))
                            return false;

                        RefreshBezeichnungByRequest(await MdeBuilder.ProcessUserInputEvent(BelegartenUserInputEvents.UserInputArtikel, this.VENummer, MdeBelegPosition));
                    }
                    break;
                case 2:
                    // Without Rvb, articles are requested one after another until the selection is
                    // cancelled; with Rvb, the pallet branch below is taken instead.
                    while (!DatabaseState.HasRvb)
                    {
                        var artVar = await artBestService.RequestArtikelToLagerplatz(MdeBelegPosition.LagerPlatzID, MdeBuilder.Mengenart,
                        AppResources.CaptionArtikel + " " + AppResources.CaptionSelect, MdeBelegPosition.Lagerplatz?.Kurzbezeichnung, true);

                        if (artVar == null)
                            break;

                        // request feedback before position is saved to keep FahrplanStop for this Position...
                        if (!await this.Validate(artVar.Item1, artVar.Item2, MdeBelegPosition.Lagerplatz))
                            return false;

                        RefreshBezeichnungByRequest(await MdeBuilder.ProcessUserInputEvent(BelegartenUserInputEvents.UserInputArtikel, this.VENummer, MdeBelegPosition));
                    }
                    if (DatabaseState.HasRvb)
                    {
                        IEnumerable<PalettenItem> res = null;
                        try
                        {

                            // The loop repeats while the pallet lookup returns null and ends when
                            // the article selection is cancelled.
                            while (res == null)
                            {
                                var artVar = await artBestService.RequestArtikelToLagerplatz(MdeBelegPosition.LagerPlatzID, MdeBuilder.Mengenart,
                                AppResources.CaptionArtikel + " " + AppResources.CaptionSelect, MdeBelegPosition.Lagerplatz?.Kurzbezeichnung, true);


                                if (artVar == null)
                                    break;

                                var palBestandService = new PalettenDataProvider(Navigation);
                                res = await palBestandService.GetPalettenPositionenToLagerplatz(artVar.Item1.Artikelnummer,
                                    artVar.Item2.AuspraegungID, MdeBelegPosition.LagerPlatzID, MdeBuilder.Mengenart);

                                if (res == null)
                                    continue;

                                // An empty pallet result means the article lies loose at the
                                // location and is set directly; a non-empty result processes each
                                // pallet instead.
                                bool ok = res.Any() == false;

                                // request feedback before position is saved to keep FahrplanStop for this Position...
                                if (ok)
                                    ok = await Validate(artVar.Item1, artVar.Item2, MdeBelegPosition.Lagerplatz);

                                if (ok)
                                {
                                    RefreshBezeichnungByRequest(await MdeBuilder.ProcessUserInputEvent(
                                        BelegartenUserInputEvents.UserInputArtikel, this.VENummer, MdeBelegPosition));
                                    return true;
                                }
                                List<PalettenItem> resList = res.ToList();

                                for (int i = 0; i < resList.Count; ++i)
                                {
                                    var item = resList[i];
                                    if (item == null)
                                        continue;

                                    // each pallet's positions join the document
                                    foreach (var palPos in await MdeBuilder.AddPalette(item, item.LagerPlatz ?? MdeBelegPosition?.Lagerplatz, MdeBelegPosition?.SollBelegPosition))
                                        await AddPosition(palPos, false);
                                }

                                RefreshBezeichnungByRequest(await MdeBuilder.ProcessUserInputEvent(BelegartenUserInputEvents.UserInputArtikel, this.VENummer, MdeBelegPosition));
                            }
                        }
                        catch (Exception ex)
                        {
                            string msg = string.IsNullOrWhiteSpace(ex.Message) ? AppResources.ErrorUnknown : ex.Message;
                            ShowError(msg);
                            return false;
                        }
                    }
                    break;
                default:
                    return true;
            }

            await ShowPositionInfo(true);
            return true;
        }

        bool inSubmit = false;

        private async Task HandleOnlineKommissionierungMode(MdePositionsType mdePositionsType)
        {
#if OTHER_VERSION // ValidationProcessor.PaletteExpected exists nowhere
            if (MdeBuilder.Validator.PaletteExpected)
            {
                MdeUserMessageBox.ShowMessage(AppResources.ErrorPaletteExpected, AppResources.Hint);
                return;
            }
#endif
            // Without a current position a new one is created first, and for a Sollbeleg the next
            // open position is proposed before picking starts.
            if (MdeBelegPosition == null)
            {
                Kurzbezeichnung = "";
                Menge = "0";
                VENummer = "";
#if OTHER_VERSION // MdeBelegBuilderBase.NewPosition exists nowhere
                this.MdeBuilder.NewPosition(SetFocus);
#endif
                
                if (this.MdeBuilder.MdeBelegart.IstSollBelegBool)
                {
                    await SuggestNextPosition(new SuggestPositionBehavior());
                }
            }

            // Queued article inputs are dropped, because the online picking flow takes over the
            // current position.
            UserInputCommandQueue.Clear();
#if OTHER_VERSION // SavePosition, SubmitArtikelNummerAndBarcode, MdeBeleg.SaveMode/SaveAll exist nowhere
            var sp = SavePosition();
#endif
            var mdePos = MdeBelegPosition;

#if OTHER_VERSION // see above
            // When nothing is submitted, a changed position is still saved in batch mode before
            // returning.
            if ((await MdeBuilder.SubmitArtikelNummerAndBarcode(SetFocus)) == SubmitType.NoSubmit)
            {
                if (sp == MdeInputChangeResult.Change)
                {
                    MdeBuilder.MdeBeleg.SaveMode = MdeDataSaveModus.batchmode;
                    MdeBuilder.SaveAll();
                }
                return;
            }
#endif

            inSubmit = true;
            bool ok = true;
            LagerplaetzeItem lpItem = null;
            try
            {
                this.IsBusy = true;
                // The short delay lets the busy indicator reach the visual tree before the
                // long-running checks.
                await Task.Delay(100); // Update VisualTree!!!
                _inKommProcess = true;

                bool res = await this.MdeBuilder.ValidateEvent(BelegartenSubmitEvents.SubmitOnlineKommissionierung, mdePos.Artikelnummer);
                if (!res)
                {
                    Kurzbezeichnung = "";
                    Menge = "0";
                    VENummer = "";
                    SetFocus?.Invoke(BelegConstants.ScannerArtikel);
                    _inKommProcess = false;
                    return;
                }

                // With MengeExpectedNotZero a quantity of zero stops picking, and the expectation
                // is reset so the next input starts clean.
#if OTHER_VERSION // ValidationProcessor.MengeExpectedNotZero/ResetMengeExpected exist nowhere
                if (MdeBuilder.Validator.MengeExpectedNotZero && mdePos.Menge == 0d)
                {
                    Kurzbezeichnung = "";
                    SetFocus?.Invoke(BelegConstants.ScannerArtikel);
                    _inKommProcess = false;
                    MdeBuilder.Validator.ResetMengeExpected();
                    ShowError(AppResources.ErrorMengeIsZero);
                    return;
                }
#endif
                this.IsBusy = false;

                lpItem = await this.RequestZielLagerplatz(mdePos, false);
                ok = lpItem != null;
                // storing same position again without changing all attributes
                // in eventhandler - BelegartenSubmitEvents.SubmitOnlineKommissionierung
                // to keep position at first place
#if OTHER_VERSION // SavePosition and MdeBeleg.AddOrUpdatePosition exist nowhere
                if (sp == MdeInputChangeResult.Change)
                    MdeBuilder.MdeBeleg.AddOrUpdatePosition(mdePos);
#endif

                if (ok)
                    ok = await AddKommissionierungEnde(MdeBelegPosition.Referenzen.SelectMany(r => r.Paletten).LastOrDefault(),
                        null, 0, mdePositionsType);
            }
            finally
            {
                inSubmit = false;
                this.IsBusy = false;
                
                SetFocus?.Invoke(BelegConstants.ScannerArtikel);
            }
        }

        private async Task<bool> AddKommissionierungEnde(MdeBelegPositionReferenzPal mdePosPal, LadungstraegerItem lt,
                int ltAnzahl, MdePositionsType mdePositionsType)
        {
            // The target location is asked for the last position of the Beleg; it is null when the
            // Beleg has no positions.
            var lastPos = MdeBuilder.MdeBeleg.Positionen.LastOrDefault();
            if (lastPos == null)
                return false;
            var lpItem = await RequestZielLagerplatz(lastPos, true);
            if (lpItem == null)
                return false;

            var ufSrv = new UserFieldsService(Navigation);

            var ufs = UserDefinedFieldsProvider.GetUserDefinedFields(SettingsService.LocalConnection, null, new MdeBelegPosition().UserDefinedFieldsClassName);
            if (!await ufSrv.RequestUserFields(UserFieldAnzeigeModus.PositionFuellen,
                MdeBuilder, MdeBelegPosition.UserDefinedFieldsClassName, ufs,
                MdeBelegPosition, AppResources.CaptionUserFields, TitleCaption2))
                return false;


            // Without a pallet reference an empty one is created, with no pallet and VE 0, so
            // EndKommissionierung always gets a reference.
            if (mdePosPal == null)
            {
                mdePosPal = new MdeBelegPositionReferenzPal();
                mdePosPal.SetPalette(null);
                mdePosPal.Versandeinheit = 0; // reset VE if Lt not set!
            }

            MdeBuilder.EndKommissionierung(mdePosPal, lt, ltAnzahl, ufs, lpItem, mdePositionsType);

            _inKommProcess = false;

            // Online picking stays offered only for OnlineKommissionierungModus 2 or 4, the same
            // rule as in the constructor.
            ShowOnlineKomm = (MdeBuilder.MdeBelegart.OnlineKommissionierungModus == 2)
                || (MdeBuilder.MdeBelegart.OnlineKommissionierungModus == 4);
            
            return true;
        }

        private async Task<LagerplaetzeItem> RequestZielLagerplatz(MdeBelegPosition mdePos, bool ignoreKomProcess)
        {
            bool lpSet = false;

            LagerplaetzeItem lp = null;
            try
            {
                // Nothing is asked when the article is not provided; the finally block then clears
                // the target location and moves focus back to the article field.
#if OTHER_VERSION // IsArtikelBereitgestellt, Settings.ZielLagerplatzZwingend/JobDestinationAddress, BestandswirkungOut, FindZielLagerplatzFromPalette exist nowhere
                bool res = await MdeBuilder.IsArtikelBereitgestellt(mdePos);

                if (!res)
                    return null;
#endif

                mdePos.SetZielLagerplatz(null);
#if OTHER_VERSION // see above
                if (res && Settings.ZielLagerplatzZwingend && MdeBuilder.MdeBelegart.IstSollBelegBool
                    && MdeBuilder.MdeBelegart.BestandswirkungOut > 0)
                {
                    FindZielLagerplatzFromPalette(mdePos);
                }

                // With a job destination address configured no location is asked for here, so the
                // method returns null.
                if (string.IsNullOrWhiteSpace(Settings.JobDestinationAddress))
#endif
                {
                    if (ignoreKomProcess)
                    {
                        lp = await new LagerplatzDataProvider(Navigation).SearchAsync(manuelCall: true);
                    }
                    else
                    {
                        this.IsBusy = false;
                        lp = await new LagerplatzDataProvider(Navigation).SearchAsync(manuelCall: true);
                    }

                    lpSet = lp != null;
                }


                if (lpSet)
                {
                    mdePos.SetZielLagerplatz(lp);

                    // The pause after setting the target lets the UI settle, and the method
                    // continues off the captured context because of ConfigureAwait(false).
                    await Task.Yield();
                    await Task.Delay(500).ConfigureAwait(false);
                    return lp;
                }
                else
                    return null;
            }
            finally
            {
                // Any path without a location, including cancel and exceptions, leaves the
                // position with no target location.
                if (lp == null)
                {
                    SetFocus?.Invoke(BelegConstants.ScannerArtikel);
                    mdePos.SetZielLagerplatz(null);
                }
            }
        }

#if OTHER_VERSION // other version of the save (MdeBeleg.SaveMode, MdeBelegeStack, CloseMode, KennzeichnungLadeEinheiten exist nowhere); built: SaveAllPositionsAsync in PositionErfassungViewModel.Save.cs
        private async Task SaveBeleg(BelegSaveMode belegSaveMode)
        {
            if (!this.SeriennummerEntryVisible)
            {
                Notification?.Invoke(AppResources.CaptionSave);
                await Task.Delay(500);
            }

            bool isSollBeleg = MdeBuilder.MdeBelegart.IstSollBelegBool;

            // Saving is skipped when a save is already running, saving is disabled, or the Beleg
            // has no positions; the event checks below can stop it before anything is written.
            bool saving = false;
            if (!InSaveMDeBeleg && MdeBuilder.MdeBeleg.SaveMode != MdeDataSaveModus.Disabled && MdeBuilder.MdeBeleg.Positionen.Count > 0)
            {
                InSaveMDeBeleg = true;
                saving = true;
                if (MdeBuilder.SollBeleg != null && MdeBuilder.SollBeleg.IsVirtuell)
                {
                    var ok = await MdeBuilder.ValidateEvent(BelegartenSubmitEvents.OnSaveLieferscheinVirtuell, null);
                    if (!ok)
                    {
                        InSaveMDeBeleg = false;
                        return;
                    }
                }

                if (MdeBuilder.Validator.MengeExpectedNotZero)
                {
                    var ok = await MdeBuilder.ValidateEvent(BelegartenSubmitEvents.OnSaveBelegMengeExpectedNotZero, null);
                    if (!ok)
                    {
                        InSaveMDeBeleg = false;
                        return;
                    }
                }
            }

            // A Sollbeleg counts as finished only when no stacked Beleg still holds a position
            // with MengeArt NoChange and CanTruncateSollbeleg agrees; then the save closes it
            // without asking.
            if (saving && isSollBeleg
                && MdeBelegeStack.Where(b => b.Positionen.Where(p => p.MengeArt == NoChange).Count() > 0).Count() == 0
                && CanTruncateSollbeleg(MdeBuilder.SollBeleg))
            {
                belegSaveMode = BelegSaveMode.FullfilledSollbeleg;
            }

            // 1. frage, ob aktueller Lieferschein/Kommissionierung als "erledigt" gesetzt werden soll...
            if (saving && MdeBuilder.MdeBeleg.SaveMode != MdeDataSaveModus.Disabled && MdeBuilder.MdeBeleg.Positionen.Count > 0)
            {
                if (isSollBeleg)
                {
                    await RelieseSollPosition();

                    if (belegSaveMode != BelegSaveMode.FullfilledSollbeleg)
                    {
                        if (MdeBuilder.MdeBelegart.CloseMode == SollBelegCloseMode.CloseEach)
                        {
                            string capt1 = AppResources.CaptionSollBelegSchliessen;

                            string capt2 = string.Format("{0}: {1}",
                                MdeBuilder.SollBeleg.BelegartCaption, MdeBuilder.SollBeleg.BelegNr);

                            bool markAsFullfilled = await MdeUserMessageBox.AskForConfirmation(capt2, capt1, AppResources.CaptionChange);

                            if (markAsFullfilled)
                                belegSaveMode = BelegSaveMode.FullfilledSollbeleg;
                        }
                    }
                }

                await MdeBuilder.SaveBeleg(belegSaveMode);

                // The flag is cleared right after MdeBuilder.SaveBeleg so that a later save can
                // run; while it is set, the guarded save and close blocks above are skipped.
                InSaveMDeBeleg = false; // MdeBuilder.SaveBeleg() can be extended by events having their own save mechanism

                if (belegSaveMode == BelegSaveMode.FullfilledSollbeleg)
                {
                    var km1 = MdeBuilder.SollBeleg.KennzeichnungLadeEinheiten;
                    ContinueWithSollBeleg(km1);
                }
                else if (isSollBeleg && BelegIsSollbelegAndAllFullfiled())
                {
                    ContinueWithSollBeleg(MdeBuilder.SollBeleg.KennzeichnungLadeEinheiten);
                }
                else if (MdeBuilder.MdeBelegart.TruncateOpenMengenAfterSaveLast)
                {
                    ContinueWithSollBeleg(MdeBuilder.SollBeleg?.KennzeichnungLadeEinheiten);
                }
                else if (this.MdeBuilder.MdeBelegart.BestandskennungTyp == MdeBelegartBestandTyp.Hauptartikel)
                {
                    this.SetFocus?.Invoke("scanner_artikel_entry");
                }
                else
                {
                    this.SetFocus?.Invoke("scanner_lp_entry");
                }
            }
            else
            {
                InSaveMDeBeleg = false;
            }
        }
#endif

#if OTHER_VERSION // other version: needs members that exist nowhere; nothing calls GetSollBelegUpdateMode
        private async Task<SollBelegUpdateMode> GetSollBelegUpdateMode()
        {
            
            Device.BeginInvokeOnMainThread(() => SetFocus?.Invoke(null));
            var ret = await Navigation.ShowMdeBottomSheet(ModalContent.SollBelegUpdateMode, new BottomSheetParams()
            {
                IsParametered = true,
                Title = AppResources.CaptionSollBelegAnlegen,
                Right1 = AppResources.ButtonJa,
                Right2 = AppResources.ButtonNein
            }) as Tuple<bool?, BottomSheetParams>;
            
            if (ret?.Item1 == null)
                return SollBelegUpdateMode.NoUpdate;
           
            return new SollBelegUpdateMode()
            {
                AddBelegpositions = true,
                Save2NewBeleg = !ret.Item1.Value,
            };
        }
#endif

        async Task RelieseSollPosition()
        {
            if (MdeBelegPosition == null)
                return;

            if (MdeBelegPosition.SollBelegPosition == null)
                return;

            var posnsFlat = MdeBuilder.MdeBeleg.PositionenFlattern();
            // A position already stored in the Beleg, or another position with the same Soll line,
            // keeps that Soll line reserved.
            if (MdeBuilder.MdeBeleg.PositionenFlattern().Contains(MdeBelegPosition))
                return;

            if (posnsFlat.Any(p => p.SollBelegPosition == MdeBelegPosition.SollBelegPosition))
            {
                return;
            }

            await MdeBuilder.RelieseSollBelegPosition(MdeBelegPosition.SollBelegPosition, false);
        }

        public async Task<int> GetVorschlagSollPositionLagerplatzId(string title2)
        {
            return await MdeBuilder.GetVorschlagSollPositionLagerplatzId(title2);
        }

#if OTHER_VERSION // other version of SuggestNextPosition (built: PositionErfassungViewModel.SuggestPosition.cs)
        public async Task SuggestNextPosition(SuggestPositionBehavior suggestPositionBehavior, bool forcePositionInit = false)
        {
            var posnsFlat = MdeBuilder.MdeBeleg.PositionenFlattern();

            var mdePos = await MdeBuilder.GetSollBelegPosition(null);

            ValidateSuggestNextPosition();

            // No proposal while open Soll lines still remain: the user is told, and the current
            // input is either reset (forcePositionInit) or the screen returns to the root.
            if (mdePos == null)
            {
                if (MdeBuilder.SollBeleg.Positionen.Exists(a => !a.Fullfilled))
                {
                    if (forcePositionInit)
                    {
                        MdeUserMessageBox.ShowMessage(AppResources.CaptionNoMorePositions, AppResources.Hint);
                        MdeBelegPosition.Lagerplatz = null;
                        MdeBelegPosition.LagerPlatzID = 0;
                        MdeBelegPosition.ArtikelItem = null;
                        MdeBelegPosition.Artikelnummer = null;
                        MdeBelegPosition.Menge = 0;
                        OnPropertyChanged(nameof(Menge));
                        Artikelnummer = null;
                        SetFocus?.Invoke(BelegConstants.ScannerLpEntry);
                        return;
                    }
                    // #3524: bei Merhfachkommissionierungen die nächste zu kommissioinierende Position vorschlagen, wenn der Online-Kommissionierungsmodus aktiv ist...
                    // Kann jedoch nur für eine Position vorgeschlagen werden, da die Variable lokal bzw. nicht Servernahe ist...
                    if (MdeBuilder.MdeBelegart.HasFlag(MdeBelegartFlags.OnlineKommVirt))
                    {
                        var mde3 = await MdeBuilder.GetSollBelegPosition(null, true);
                        if (mde3 != null)
                        {
                            await Device.InvokeOnMainThreadAsync(
                                () => MdeUserMessageBox.ShowMessage(AppResources.CaptionMehrfachkommissionierungUebernommen, AppResources.Hint));

                            await SetMdePositionWithoutValidations(mde3);
                            Artikelnummer = MdeBelegPosition.Artikelnummer;
                            SetFocus?.Invoke(MdeBelegPosition.LagerPlatzID == 0 ? BelegConstants.ScannerLpEntry : BelegConstants.ScannerArtikel);
                            return;
                        }
                    }
                    
                    // OnlyKomi just keeps the current article number and shows no message.
                    switch(suggestPositionBehavior?.SelectBehavior.GetValueOrDefault())
                    {
                        case SuggestPositionType.OnlyKomi:
                            Artikelnummer = MdeBelegPosition.Artikelnummer;
                            return;
                        default:
                            break;
                    }

                    await RelieseSollPosition();

                    await Device.InvokeOnMainThreadAsync(
                    () => MdeUserMessageBox.ShowMessage(AppResources.CaptionNoMorePositions, AppResources.Hint)
                        );

                    Navigation.PopToRootAsync();

                    if (MdeBuilder.Validator.TabsDisabled == false)
                    {
                        MdeBuilder.NewPosition(null);
                        MdeBelegPosition.EmptyResult = true;
                        MdeBelegPosition.EmptyResultText = AppResources.CaptionNoMorePositions;
                    }
                    return;
                }
            }
            else
            {
                // gelieferte Position direkt übernehmen und mit Aktion fortfahren...

                if (suggestPositionBehavior != null)
                {
                    switch (suggestPositionBehavior.SelectBehavior)
                    {
                        // JustSkip only reports Regular back to the caller and does not take over
                        // the proposed position.
                        case SuggestPositionType.JustSkip:
                            suggestPositionBehavior.ReturnValue = SubmitType.Regular;
                            return;
                        default:
                            break;
                    }
                }

                // A proposed position not yet in the Beleg is taken over, and focus goes to the
                // quantity field when a location is known, otherwise to the location field.
                if (mdePos != null && !posnsFlat.Contains(mdePos))
                {
                    var inLocalPositions = posnsFlat.Where(p => p.SollBelegPosition != null &&
                        p.SollBelegPosition.PositionId == mdePos.PositionId).FirstOrDefault();

                    var takeOver = await Device.InvokeOnMainThreadAsync(
                    () =>
                    {
                        return MdeUserMessageBox.ShowMessage(string.Format(AppResources.CaptionPositionTakeOver, mdePos.LfdNr, mdePos.Artikelnummer),
                            AppResources.Hint, MessageBoxType.JaNein);
                    }
                        );
                    if (!takeOver)
                        return;

                    // takeover position...
                    await SetMdePositionWithoutValidations(mdePos);

                    // goto Menge-input
                    if (MdeBelegPosition.LagerPlatzID != 0)
                        SetFocus?.Invoke(BelegConstants.ScannerMenge);
                    else
                        SetFocus?.Invoke(BelegConstants.ScannerLpEntry);
                    return;
                }

                // When auto-confirm is off, the proposed position's values are shown and focus
                // goes to the quantity field for confirmation.
                if(!await PositionAutoBestaetigen())
                {
                    Artikelnummer = mdePos.Artikelnummer;
                    Menge = mdePos.Menge;
                    Title = AppResources.Hint;
                    Message = AppResources.CaptionPositionExists;
                    SetFocus?.Invoke(BelegConstants.ScannerMenge);
                }
            }

            return;
        }
#endif

        private async Task<bool> ValidatePalette(PalettenItem palItem)
        {
            if (!await MdeBuilder.Validator.Validate(palItem.LagerPlatz))
                return false;

            if (!await MdeBuilder.ValidateEvent(BelegartenSubmitEvents.SubmitLagerplatz,
            palItem.LagerPlatz.PlatzID.ToString(), MdeBelegPosition))
                return false;

            if (!await MdeBuilder.Validator.Validate(palItem))
                return false;

            foreach (var palPos in palItem.Positionen)
            {
                if (!await MdeBuilder.Validator.Validate(palPos))
                    return false;

                if (!await MdeBuilder.Validator.Validate(palPos.ArtikelItem))
                    return false;

                if (!await MdeBuilder.Validator.Validate(new Tuple<ArtikelItem, ArtikelVariantenItem>(
                    palPos.ArtikelItem, palPos.ArtikelVariant)))
                    return false;
            }

            // Child pallets are validated recursively, so a single invalid child stops the whole
            // pallet.
            if (palItem.ChildPaletten.Any())
            {
                foreach (var pal in palItem.ChildPaletten)
                {
                    if (!await ValidatePalette(pal))
                        return false;
                }
            }

            return true;
        }

        private void ValidateSuggestNextPosition()
        {
            // check, whether empty message has already ocurred
           
            ShowNoSollPosVorschlag = false;
            ShowNoSollPosVorschlagArtikel = false;

            try
            {
                if (MdeBelegPosition == null)
                    return;

                if (!MdeBuilder.MdeBelegart.IstSollBelegBool)
                    return;

                // current position already fullfilled...?
                if (!MdeBuilder.SollBeleg.Positionen.Exists(a => !a.Fullfilled))
                    return;

                if (MdeBuilder.SollBeleg.IsVirtuell)
                    return;

                // Belegart property 10027 set to 0 turns off the hints for no proposal.
                if (MdeBuilder.MdeBelegart.GetProperty<Int16>(10027) == 0 )
                    return;
                
                // no artikelnumber - warning, that you can take over the position...
                if (string.IsNullOrWhiteSpace(MdeBelegPosition.Artikelnummer))
                    ShowNoSollPosVorschlag = true;

                if (MdeBelegPosition.LagerPlatzID == 0)
                {
                    ShowNoSollPosVorschlagArtikel = true;
                }
            }
            finally
            {
                OnPropertyChanged(nameof(ShowNoSollPosVorschlag));
                OnPropertyChanged(nameof(ShowNoSollPosVorschlagArtikel));
            }
        }

#if OTHER_VERSION // other version of the pallet step (BelegPjStoreService, MapToMdePositions, bottom sheets exist nowhere); built: MdeBelegBuilderBase.AddPalette
        private async Task<bool> ProcessPalette(PalettenItem palItem, bool forceAdd = false)
        {
            if (System.Linq.Enumerable.Any(BelegPjStoreService.PositionenFlattern(palItem.Positionen)))
            {
                LagerplaetzeItem lpItem;

                var mde = PalettenDataProvider.MapToMdePositions(MdeBuilder.MdeBeleg, palItem);

                if (mde.Count() == 0)
                {
                    return false;
                }

                // The target location is only asked for by hand when exactly one position maps
                // from the pallet, the call is not a forced add, and no job destination address is
                // configured.
                bool manualLpSet = (forceAdd == false && mde.Count() == 1 && string.IsNullOrWhiteSpace(Settings.JobDestinationAddress));

                // With VolleMengeBereitstellen, a Soll line not yet fulfilled in process never
                // prompts for a location by hand.
                if (mde.First().SollBelegPosition != null && MdeBuilder.MdeBelegart.VolleMengeBereitstellen && !mde.First().SollBelegPosition.IsFullfilledInProcess)
                    manualLpSet = false;


                if (manualLpSet)
                {
                    lpItem = await this.SubmitInput(null, "Lagerplatz", "Lagerplatz") as LagerplaetzeItem;
                    if (lpItem == null)
                        return true;

                    // need to restore form original position, don't mixup...
                    palItem.LagerPlatz = lpItem;
                    mde = PalettenDataProvider.MapToMdePositions(MdeBuilder.MdeBeleg, palItem);

                    if (mde.Count() == 0)
                    {
                        
                        ShowNoSollPosVorschlag = true;
                        OnPropertyChanged(nameof(ShowNoSollPosVorschlag));
                        Notification?.Invoke(AppResources.CaptionNoMorePositions);
                        return false;
                    }
                }

                if (!await ValidatePalette(palItem))
                    return true;

                var posns = MdeBuilder.MdeBeleg.PositionenFlattern();
                foreach (var item in mde.Where(m => m.SollBelegPosition != null))
                {
                    var inBeleg = posns.Where(p => p.SollBelegPosition == item.SollBelegPosition).FirstOrDefault();
                    if (inBeleg == null)
                        continue;

                    // Worked example: the mapped pallet quantity is 5, a Lieferschein position for
                    // the same Soll line holds 3, and the Soll line has Menge 10 with
                    // MengeKommissioniert 4. The open quantity is then 5 + 3 + 10 - 4 = 14.
                    double openMenge = item.Menge;

                    if (MdeBuilder.MdeBelegart.IstSollBelegBool)
                    {
                        // Lieferschein ohne "Mengenzusammenführung"
                        // Addierung der Position im aktuell bearbeiteteten Lieferschein bei bereits kommisionierter Menge
                        // sonst wäre sie doppelt
                        if (!(this.MdeBuilder.MdeBelegart.BestandskennungTyp == MdeBelegartBestandTyp.Hauptartikel && MdeBuilder.MdeBelegart.VolleMengeBereitstellen))
                            foreach (var pos in posns.Where(p => p.PositionType == MdePositionsType.LieferschPosition))
                            {
                                if (pos.SollBelegPosition == null)
                                    continue;

                                if (pos.SollBelegPosition.SollPositionId == item.SollBelegPosition.SollPositionId)
                                    openMenge += pos.Menge;
                            }

                        var sollPos = MdeBuilder.SollBeleg.Positionen.Where(a => a.SollPositionId == item.SollBelegPosition.SollPositionId).FirstOrDefault();

                        if (sollPos != null)
                        {
                            openMenge += sollPos.Menge;
                            openMenge -= sollPos.MengeKommissioniert;
                        }
                    }

                    // Only Soll lines that already have a position in the current Beleg get their
                    // open quantity rewritten; the others were skipped by the continue above.
                    inBeleg.SollBelegPosition.Menge = openMenge;
                }

                bool nachfrageMehrfachMenge = Settings.AskUserForMultipleOrTotalSollbelegMenge && BelegPjStoreService.PositionenFlattern(mde).Any(p => p.Menge != 1d);

                // When the mapped quantities differ from 1 and the user does not confirm the total
                // in the first quantity popup, a manual-location flow asks once more and falls
                // back to quantity 1 per position.
                if (nachfrageMehrfachMenge && true != ( await Navigation.ShowMdeBottomSheet(AppWorkspaceContent.MengePopup, null)  as BottomSheetParams)?.Inhalt.Item4 )
                {
                    if (manualLpSet && true != (await Navigation.ShowMdeBottomSheet(AppWorkspaceContent.MengePopup, null) as BottomSheetParams)?.Inhalt.Item4)
                    {
                        BelegPjStoreService.PositionenFlattern(mde).ToList().ForEach(p => p.Menge = 1d);
                        Artikelnummer = mde.FirstOrDefault()?.Artikelnummer;
                        SetFocus?.Invoke(BelegConstants.ScannerMenge);
                        return true;
                    }
                }
               

                // In the manual-location path the positions are not added here; input continues at
                // the quantity entry.
                if (manualLpSet)
                    return true;

                // An existing position for the same Soll line only gets its quantity replaced, so
                // the same Soll line is not added twice.
                foreach (var m in mde.Where(x => x.SollBelegPosition != null))
                {
                    var fPos = posns.FirstOrDefault(
                        aa => aa.SollBelegPosition == null ? false :
                        aa.SollBelegPosition.PositionId == m.SollBelegPosition.PositionId);

                    if (fPos != null)
                    {
                        fPos.Menge = m.Menge;
                        continue;
                    }

                    MdeBuilder.MdeBeleg.Positionen.Add(m);
                }

                var info = new Tuple<string, string>(palItem.ArtikelItem.Artikelnummer, palItem.ArtikelVariant.AuspraegungID);
                if (!await MdeBuilder.ValidateEvent(BelegartenSubmitEvents.SubmitArtikelnummer, info, null))
                    return true;
            }

            return true;
        }
#endif

        private async Task<bool> PositionAutoBestaetigen()
        {
            if (!MdeBuilder.MdeBelegart.IstPositionAutoBestaetigenBool)
                return false;

            // Auto-confirm submits the quantity directly and tells the caller the position was
            // handled.
            await SubmitMengeInput(null);
            return true;
        }
    }
}
