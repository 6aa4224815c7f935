using belnetor.Extensions.Data;
using belnetor.Extensions.Data.FromSage;
using belnetor.Extensions.Http;
using belnetor.Mde.Next.Behaviors;
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Data.Services;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Tools;
using belnetor.Mde.Next.Validators;
using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Views;
using Microsoft.Extensions.DependencyInjection;
using MvvmHelpers.Commands;
using Rg.Plugins.Popup.Pages;
using Rg.Plugins.Popup.Services;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Internals;

namespace belnetor.Mde.Next.Builders
{
    public partial class MdeBelegBuilderBase
    {
        /// <summary>
        /// Shared state for building one MdeBeleg: holds the target document (SollBeleg), a stack
        /// of suspended documents for online production, and per-key caches of batches and load
        /// carriers that are reused as suggestions for later positions.
        /// </summary>
        internal readonly INavigation _navigation;
        internal IHttpRequestProvider _httprequestProvider;
        internal ISettingsService _settingsService;
        internal IDialogService _dialogService;
        internal IErfassungRestoreService _erfassungRestoreService;
        internal MdeGeraeteDataProvider _mdegeraeteService;
        internal MdeBelegDataProvider _mdeBelegService;
        internal SollBelegDataProvider _sollBelegService;
        internal BelegartenEventsService _belegartenEventsService;

        private MdeBelegartenItem _belegart;
        public FaBelegItem FaBeleg { get; set; }
        public MdeBelegartenItem MdeBelegart 
        { 
            get => _belegart; 
            // Setting the type also resets CurrentBestandsWirkung from it, so a value set earlier
            // by hand is overwritten. The value must not be null, because its Bestandswirkung is
            // read at once.
            internal set
            {
                _belegart = value;
                CurrentBestandsWirkung = _belegart.Bestandswirkung;
            }
        }

        public MdeBeleg MdeBeleg { get; private set; }

        private MdeBeleg _sollBeleg;
        public MdeBeleg SollBeleg 
        { 
            get => _sollBeleg;
            // Every target document assigned here is stamped with the current user as Bearbeiter.
            // The value must not be null; if the settings service or user is missing, Bearbeiter
            // becomes null.
            protected set
            {
                _sollBeleg = value;
                _sollBeleg.Bearbeiter = _settingsService?.MdeUser?.UserName;
            }
        }

        /// <summary>
        /// Each entry pairs a suspended MdeBeleg (Item1) with its SollBeleg (Item2).
        /// StartPpsOnlineBeleg pushes an entry and FinishPpsOnlineBeleg pops it, so nested online
        /// production runs unwind in LIFO order.
        /// </summary>
        public Stack<Tuple<MdeBeleg, MdeBeleg>> MdeBelegeStack { get; private set; } = new Stack<Tuple<MdeBeleg, MdeBeleg>>();

        public short CurrentBestandsWirkung { get; set; }

        public int LagerplatzIdStartPoint { get; set; }

        public Dictionary<string, List<MdeBelegPositionReferenzCh>> ChargenStack { get; private set; } = new Dictionary<string, List<MdeBelegPositionReferenzCh>>();
        public Dictionary<string, List<MdeBelegPositionLadungstraeger>> LadungstraegerStack { get; private set; } = new Dictionary<string, List<MdeBelegPositionLadungstraeger>>();

        public ArtikelMengenart Mengenart { get; set; } = default(ArtikelMengenart);

        public ValidationProcessor Validator { get; set; }

        public bool InOnlineProduktionMode {  get; private set; }

        /// <summary>
        /// The services are resolved from the global provider before MdeBelegart is set. The data
        /// providers are created per instance and bound to this navigation stack.
        /// </summary>
        public MdeBelegBuilderBase(INavigation navigation, MdeBelegartenItem belegart)
        {
            _navigation = navigation;

            _httprequestProvider = Startup.ServiceProvider.GetService<IHttpRequestProvider>();
            _settingsService = Startup.ServiceProvider.GetService<ISettingsService>();
            _dialogService = Startup.ServiceProvider.GetService<IDialogService>();
            _erfassungRestoreService = Startup.ServiceProvider.GetService<IErfassungRestoreService>();

            MdeBelegart = belegart;

            _mdegeraeteService = new MdeGeraeteDataProvider(navigation);

            _belegartenEventsService = new BelegartenEventsService(navigation);

            _mdeBelegService = new MdeBelegDataProvider(navigation);
            _sollBelegService = new SollBelegDataProvider(navigation);
        }

        public virtual async Task<BelegErfasungResultMessage> RequestPositionen(PositionErfassungViewModel vm, MdeBelegPosition lastPos = null)
        {
            // A position passed in keeps its own bin as the start point; otherwise the user is
            // asked. -1 means the bin selection was closed without a choice, and the capture is
            // then cancelled.
            LagerplatzIdStartPoint = lastPos?.LagerPlatzID ?? await vm.GetVorschlagSollPositionLagerplatzId(vm.TitleCaption2);
            if (LagerplatzIdStartPoint == -1) return new BelegErfasungResultMessage(Data.ValidationMessageType.Cancel);
            var page = new ErfassungPositionenPage(vm);
            await _navigation.PushAsync(page);
            // A target position that is already fulfilled must not seed the next suggestion, so
            // suggestion starts without an article.
            if (lastPos?.SollBelegPosition?.Fullfilled == true)
                lastPos = null;
            await vm.SuggestNextPosition(new SuggestPositionBehavior()
            {
                LagerplatzIdStartPoint = LagerplatzIdStartPoint,
                Artikelnummer = lastPos?.Artikelnummer,
                AuspraegungId = lastPos == null ? 0 : lastPos.AuspraegungID ,
                SollbelegMdeBelPosId = lastPos?.SollBelegPosition != null ? lastPos.SollBelegPosition.MdeBelPosID : 0,
                MultiPosVorschlag = 0,    //list of items
            }, false);
            await vm.AutoShowPositions(true);
            return (BelegErfasungResultMessage)await vm.ClosedTask;
        }


        public virtual async Task<bool> RequestMdeBelegKopfInfo(PositionErfassungViewModel vm)
        {
            // A value of 0 for property 10085 turns the header info off. The memo is only shown
            // when the document that carries it (target or own, depending on the type) has
            // non-blank memo text.
            if (MdeBelegart.GetProperty<short>(10085) == 0) return true;
            if (MdeBelegart.IstSollBelegBool && (SollBeleg == null || string.IsNullOrWhiteSpace(SollBeleg.Memo))) return true;
            if (!MdeBelegart.IstSollBelegBool && (MdeBeleg == null || string.IsNullOrWhiteSpace(MdeBeleg.Memo))) return true;
            return await vm.ShowMdeBelegKopfInfo();
        }

        /// <summary>
        ///     Save the current mde belege
        /// </summary>
        public async Task<bool> SaveBeleg(SollBelegUpdateMode mode, SollBelegSperrMode sperrMode)
        {
            try
            {
                // Missing dates default to today at midnight. A date that is already set is kept.
                MdeBeleg.Liefertermin = MdeBeleg.Liefertermin ?? DateTime.Now.Date;
                MdeBeleg.Endtermin = MdeBeleg.Endtermin ?? DateTime.Now.Date;
                MdeBeleg.AnzahlPositionen = MdeBeleg.PositionenFlattern().Count();
                MdeBeleg.Arbeitsplatz = _settingsService.MdeUser.Arbeitsplatz;
                MdeBeleg.MdeGeraeteVersion = _settingsService.AppVersion;

                //Erfassungszeiten -> setzen, wenn Erfassung gemessen wird
                if (MdeBelegart.GetProperty<short>(10098) == 0)
                {
                    //alle zeiten im MdeBeleg und in den MdeBelegPositionen auf null setzen
                    MdeBeleg.MdeErfassungBeginn = null;
                    MdeBeleg.MdeErfassungEnde = null;
                    MdeBeleg.MdeErfassungDauer = null;
                    MdeBeleg.PositionenFlattern().ForEach(a =>
                    {
                        a.MdeErfassungBeginn = null;
                        a.MdeErfassungDauer = null;
                        a.MdeErfassungEnde = null;
                        a.MdeErfassungPauseBeginn = null;
                        a.MdeErfassungPauseDauer = null;
                        a.MdeErfassungPauseEnde = null;
                    });
                }
                else
                {
                    // The duration is in whole seconds. If MdeErfassungBeginn is null, it counts
                    // from DateTime.MinValue and gives a very large number.
                    MdeBeleg.MdeErfassungEnde = DateTime.Now.StripMilliseconds();
                    MdeBeleg.MdeErfassungDauer = (decimal)(MdeBeleg.MdeErfassungEnde.GetValueOrDefault() - MdeBeleg.MdeErfassungBeginn.GetValueOrDefault()).TotalSeconds;
                }

                // Without a target document, or with a virtual one that needs no lock, printing of
                // the resulting document is requested.
                if (SollBeleg == null || SollbelegVirtual())
                    MdeBeleg.ZielbelegDrucken = 1;

                // Quantities must be spread onto the target references before the keys are rebuilt
                // and the document is sent.
                UpdateSollbelegReferences();
                MdeBeleg.UpdateKeys();

                var mdeBelegService = new MdeBelegDataProvider(_navigation);
                await mdeBelegService.SaveBeleg(MdeBeleg, MdeBelegart, mode, sperrMode);

                return true;
            }
            catch (Exception ex)
            {
                // Any failure is shown to the user and reported as false. No exception reaches the
                // caller.
                new MdeBaseViewModel(_navigation).ShowError(ex.Message);
                return false;
            }
        }

        protected virtual void InitValidators()
        {
            this.Validator = ValidationProcessor.BuildValidator(this, _navigation);
        }

        public void InitBelegTest()
        {
            InitBeleg();
        }

        /// <summary>
        /// This suspends the current document and target on the stack and starts a fresh document
        /// for the given production target. FinishPpsOnlineBeleg merges it back later.
        /// </summary>
        public void StartPpsOnlineBeleg(MdeBeleg sollBeleg)
        {
            MdeBelegeStack.Push(new Tuple<MdeBeleg, MdeBeleg>(MdeBeleg, SollBeleg));
            InitBeleg();
            SollBeleg = sollBeleg;
            MdeBeleg.SetSollBeleg(sollBeleg);
            InOnlineProduktionMode = true;
        }

        /// <summary>
        /// This merges the finished online production document into the suspended parent. Its
        /// positions are renumbered under the parent's start position and placed after it, and a
        /// matching end position is appended.
        /// </summary>
        public void FinishPpsOnlineBeleg()
        {
            if (MdeBelegeStack.Count == 0) return;
            var localPrevBeleg = MdeBeleg;
            var bepStack = MdeBelegeStack.Pop();

            // The parent must contain an OnlineProduktionStart position. If it does not, the merge
            // stops before anything is changed.
            var lastPos = bepStack.Item1.Positionen.LastOrDefault(a => a.PosType == MdePositionsType.OnlineProduktionStart) ?? 
                throw new Exception("Pos. Online-Produktion Start nicht gefunden.");

            MdeBeleg = bepStack.Item1;
            var insertPos = bepStack.Item1.Positionen.IndexOf(lastPos);

            // Positions get new IDs from the parent's sequence and become children of the start
            // position, so their IDs do not clash with the parent's own.
            localPrevBeleg.Positionen.ForEach(pos =>
            {
                pos.MdeBelPosID = MdeBeleg.GetNextBelPosId();
                pos.MdeBelPosStID = lastPos.MdeBelPosID;
            });

            // Positions with a base quantity of zero are left out of the merge.
            bepStack.Item1.Positionen.InsertRange(insertPos + 1, localPrevBeleg.Positionen.Where(a => a.MengeBasis.GetValueOrDefault() != 0.0M));

            lastPos.SubPositionen.Clear();
            // The end position copies the start position but gets fresh times, fields and ID, and
            // no sub-positions or target link, so no quantity is booked twice.
            var newEndPos = lastPos.Clone(true);
            newEndPos.PosType = MdePositionsType.OnlineProduktionEnd;
            newEndPos.Parent = MdeBeleg;
            newEndPos.MdeBelPosID = MdeBeleg.GetNextBelPosId();
            newEndPos.MdeErfassungBeginn = DateTime.Now.StripMilliseconds();
            newEndPos.MdeErfassungEnde = DateTime.Now.StripMilliseconds();
            newEndPos.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(_settingsService.LocalConnection, null, newEndPos.UserDefinedFieldsClassName);
            newEndPos.SubPositionen.Clear();
            newEndPos.SollBelegPosition = null;
            MdeBeleg.Positionen.Add(newEndPos);

            SollBeleg = bepStack.Item2;

            // The mode stays on while outer online production documents are still suspended. The
            // processed quantities are then rebuilt against the restored target.
            InOnlineProduktionMode = MdeBelegeStack.Count == 0 ? false : true;
            SyncSollBelegMengeVerarbeitet();
        }

        protected virtual void InitBeleg()
        {
            // The document ID comes from the local time to the millisecond (yyMMddHHmmssfff, for
            // example 240131143005123). Two documents started in the same millisecond on one
            // device would get the same ID.
            MdeBeleg = new MdeBeleg
            {
                Mandant = _settingsService.SelectedConnection.ManId,
                MachineID = _settingsService.DeviceService.MachineId(),
                MdeBelID = long.Parse(DateTime.Now.ToString("yyMMddHHmmssfff")),
                MdeBelegart = MdeBelegart.Bezeichnung,
                MdeErfassungBeginn = DateTime.Now.StripMilliseconds(),
                MdeBelegkennzeichen = MdeBelegart.Kennzeichen,
                Belegkennzeichen = MdeBelegart.StandardBelegartKennzeichen,
                Belegart = MdeBelegart.StandardBelegartBezeichnung,
                IstSammelbelegBool = false,
                Belegdatum = DateTime.Now.StripMilliseconds(),
                MdeErfasser = _settingsService.MdeUser?.UserName,
                Bearbeiter = _settingsService.MdeUser?.UserName,
                Belegjahr = _settingsService.ManJahr,
                Standort = _settingsService.MdeUser?.Standort,
                Arbeitsplatz = _settingsService.MdeUser?.Arbeitsplatz,
            };

            MdeBeleg.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(_settingsService.LocalConnection, 
                null, MdeBeleg.UserDefinedFieldsClassName);

            // If ManJahr is 0 here, this repeats the same assignment and the year stays 0.
            if (MdeBeleg.Belegjahr == 0)
                MdeBeleg.Belegjahr = _settingsService.ManJahr;

            // The checks run in order EK, VK, FA, so when the reference field contains several of
            // these, the last match (FA before VK before EK) wins.
            if (!string.IsNullOrWhiteSpace(MdeBelegart.Referenzfeld))
            {
                if (MdeBelegart.Referenzfeld.ToUpper().Contains("EK"))
                    MdeBeleg.ReferenzTyp = "EK";
                if (MdeBelegart.Referenzfeld.ToUpper().Contains("VK"))
                    MdeBeleg.ReferenzTyp = "VK";
                if (MdeBelegart.Referenzfeld.ToUpper().Contains("FA"))
                    MdeBeleg.ReferenzTyp = "FA";
            }

            MdeBeleg.SetSollBeleg(SollBeleg);

            // -1 means the type sets no quantity kind, and the current Mengenart is kept.
            if (MdeBelegart.MengeArt != -1)
                Mengenart = (ArtikelMengenart)(short)MdeBelegart.MengeArt;
        }

        public virtual async Task<bool> CancelBeleg(bool cancelWithoutQuestion = false)
        {
            try
            {
                var res = true;

                // Cancelling without a question skips both the online production guard and the
                // confirmation, which the internal paths rely on.
                if(!cancelWithoutQuestion)
                {
                    // An online production sub-document cannot be cancelled by the user while a
                    // parent is still suspended on the stack.
                    if (InOnlineProduktionMode == true)
                    {
                        new MdeBaseViewModel(_navigation).ShowError(AppResources.ErrOnlineProdCancel);
                        return false;
                    }

                    if (MdeBeleg.Positionen.Count > 0)
                    {
                        var popUp = new ConfirmationPopUpPage($"{AppResources.CaptionBeleNotSaved}\n{AppResources.ConfirmationContinue}")
                        {
                            YesColor = (Color)Application.Current.Resources["Error"],
                            YesTextColor = Color.White,
                            YesBorderColor = (Color)Application.Current.Resources["Error"],
                            YesCaption = AppResources.Delete,
                            YesIcon = "\uE872",

                            NoColor = Color.White,
                            NoTextColor = (Color)Application.Current.Resources["BlueDarkest"],
                            NoBorderColor = (Color)Application.Current.Resources["BlueDarkest"],
                            NoIcon = "\uE5C9",
                            NoCaption = AppResources.Cancel
                        };
                        res = await new DialogService().ShowConfirmationDialogAsync(popUp);
                    }
                }
                if(res)
                {
                    // Locks are released first, then the scanned position records on the server,
                    // then the device usage is reset to no document type.
                    await RelieseSollBeleg(SollBeleg, true);
                    await DeleteGescanntePosition4Beleg(MdeBeleg);
                    await RefreshMdeGeraeteUsageDetails(null);
                }
                return res;
            }
            catch (Exception ex)
            {
                new MdeBaseViewModel(_navigation).ShowError(ex.Message);
                return false;
            }
        }

        /// <summary>
        /// The caches are reset and a new document is built before the server cleanup, because the
        /// cleanup calls use the new document's Mandant and MachineID.
        /// </summary>
        public virtual async Task Prepare()
        {
            try
            {
                ChargenStack = new Dictionary<string, List<MdeBelegPositionReferenzCh>>();
                LadungstraegerStack = new Dictionary<string, List<MdeBelegPositionLadungstraeger>>();
                InitBeleg();
                await ClearUnusedGescanntePositionen(MdeBeleg);
                await RelieseUnusedLockedSollbelege(MdeBeleg);
                await RefreshMdeGeraeteUsageDetails(MdeBelegart.Kennzeichen);
                InitValidators();
            }
            catch (Exception ex)
            {
                new MdeBaseViewModel(_navigation).ShowError(ex.Message);
            }
        }

        public virtual async Task StartWorkflow()
        {
            try
            {
                if (SollBeleg != null)
                    await LockSollBeleg(SollBeleg.SessionID, SollBeleg.MachineID, SollBeleg.MdeBelID);
            }
            catch (Exception ex)
            {
                new MdeBaseViewModel(_navigation).ShowError(ex.Message);
            }
        }

        public virtual async Task<IEnumerable<MdeBelegPosition>> AddPalette(PalettenItem pal, LagerplaetzeItem lp, MdeBelegPosition currentSollPosition)
        {
            var res = new List<MdeBelegPosition>();
            var isSimple = pal.IsSimplePalette;
            if (!isSimple)
            {
                // If bit 2 of MengenVorschlagModus is clear, each child pallet is booked with its
                // full quantity instead of being spread over target positions.
                var fullMenge = (MdeBelegart.MengenVorschlagModus & 2) == 0;
                if(pal.ChildPaletten.Any())
                    foreach (var subPal in pal.ChildPaletten)
                        res.AddRange(await AddPalette(subPal, pal.Versandeinheit, pal.Belegjahr, lp, currentSollPosition, fullMenge));

                // A header is written for pallets that contain pallets. With PalInPalWirkung 0, an
                // empty pallet gets one as well.
                if (pal.ChildPaletten.Any() || (!pal.Positionen.Any() && MdeBelegart.PalInPalWirkung == 0))
                    res.Add(AddPaletteKopf(pal, lp, pal.Versandeinheit, pal.Belegjahr));
            }

            //positionen
            foreach (var pos in pal.Positionen)
            {
                var belPos = await AddPalettePos(pal, pos, null, null, lp, false);
                res.AddRange(belPos);
                // A simple pallet yields only the positions of its first content line.
                if (isSimple)   //keine Unterpalette, es braucht nur einen Kopf!
                    return res;
            }
            return res;
        }

        /// <summary>
        /// This walks child pallets recursively. All levels keep the NVE and year of the pallet
        /// that was scanned at the top.
        /// </summary>
        public virtual async Task<IEnumerable<MdeBelegPosition>> AddPalette(PalettenItem pal, long? fromNve, short? fromBelegjahr, LagerplaetzeItem lp, MdeBelegPosition currentSollPosition, bool fullMenge)
        {
            var res = new List<MdeBelegPosition>();
            foreach (var pp in pal.Positionen)
                res.AddRange(await AddPalettePos(pal, pp, fromNve, fromBelegjahr, lp, fullMenge));
            if (pal.ChildPaletten.Any())
                res.Add(AddPaletteKopf(pal, lp, fromNve, fromBelegjahr));
            foreach (var subPal in pal.ChildPaletten)
                res.AddRange(await AddPalette(subPal, fromNve, fromBelegjahr, lp, currentSollPosition, fullMenge));
            return res;
        }

        internal virtual void AssignFaBelegPosition(MdeBelegPosition pos)
        {
            if (pos.SollBelegPosition != null) return;
            if (FaBeleg == null) return;
            // This matches production order material lines for the article and variant, leaving
            // out lines with Materialteileart "IT". It prefers the lowest position that is not yet
            // fully produced and otherwise falls back to any match. With no match the value
            // becomes null.
            var posFaPos = FaBeleg.Positions.Where(a => a.RessourceNummer == pos.ArtikelItem.Artikelnummer
                                                        && a.AuspraegungID == pos.AuspraegungID
                                                        && a.RessourceTyp == "MA" 
                                                        && a.Materialteileart != "IT");

            var faPos = posFaPos.Where(a => a.Fertigungmenge.GetValueOrDefault() > a.Istmenge.GetValueOrDefault()).OrderBy(a => a.Position).FirstOrDefault()
                                                    ?? posFaPos.FirstOrDefault();

            pos.FaBelegPosition = faPos;
        }

        private async Task<MdeBelegPosition> AddPalettePos(PalettenItem pal, PalettenPosItem palPos, long? fromNve, short? fromBelegjahr, LagerplaetzeItem lp, 
            MdeBelegPosition sollPos, MengePosition menge)
        {
            var belPos = new MdeBelegPosition();
            {
                belPos.Parent = MdeBeleg;
                belPos.MdeErfassungBeginn = DateTime.Now.StripMilliseconds();
                belPos.MengeArt = (ArtikelMengenart)(MdeBelegart.MengeArt == -1 ? 0 : (short)MdeBelegart.MengeArt); 
                belPos.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(_settingsService.LocalConnection, null, belPos.UserDefinedFieldsClassName);
                // With a target position, belPos is replaced by a clone of it, so the preparation
                // made above is lost unless SetSollBelegPosition sets it again.
                belPos = await SetSollBelegPosition(belPos, sollPos);
            }

            belPos.AddPalettePosition(pal, palPos, fromNve, fromBelegjahr);
            belPos.SetLagerplatz(lp);
            belPos.SetMenge(menge);
            AssignFaBelegPosition(belPos);
            return belPos;
        }

        /// <summary>
        ///     Create MdeBelegPosition from palette posiotion and collection of positions from SollBeleg (if correct one found then used as reference; if Prerequests are meeted: artikel and auspraegung)
        /// </summary>
        /// <param name="pal"></param>
        /// <param name="palPos"></param>
        /// <param name="fromNve"></param>
        /// <param name="fromBelegjahr"></param>
        /// <param name="lp"></param>
        /// <param name="fullMenge"></param>
        public async Task<IEnumerable<MdeBelegPosition>> AddPalettePos(PalettenItem pal, PalettenPosItem palPos, long? fromNve, short? fromBelegjahr, LagerplaetzeItem lp, bool fullMenge)
        {
            var result = new List<MdeBelegPosition>();
            var menge = palPos.ToMenge();
            if (SollBeleg == null)
            {
                return new List<MdeBelegPosition>() { await AddPalettePos(pal, palPos, fromNve, fromBelegjahr, lp, null, palPos.ToMenge()) };
            }
            var sollPosns = SollBeleg.Positionen.Where(p => p.Artikelnummer == palPos.Artikelnummer
                                                && p.AuspraegungID == palPos.AuspraegungID
                                                && p.MengeVerarbeitet.GetValueOrDefault() < p.Menge.GetValueOrDefault()).ToList();
            if (sollPosns.Count == 0)
            {
                return new List<MdeBelegPosition>() { await AddPalettePos(pal, palPos, fromNve, fromBelegjahr, lp, null, palPos.ToMenge()) };
            }

            // For a simple pallet without full quantity, the whole quantity goes to the first open
            // target position.
            if (pal.IsSimplePalette && !fullMenge)   //Einfache Palette; (keine verschachtelten Paletten) und Menge nur Positionsweise: nimm nur eine Position aus Soll verteilt Menge auf sie 
                sollPosns = sollPosns.Take(1).ToList();

            for (var i = 0; i < sollPosns.Count; i++)
            {
                //Um jede Sollposition laufen und rest-Menge auf Positionen verteilen.
                //das Letzte Positions bekommt die gesammte Rest-Menge
                var sollPos = sollPosns[i];   //if only one sollposition found, then do not split anything, use whole menge
                var mengeBasisRequired = sollPos.MengenCalculator.GetMengeBasis((sollPos.Menge ?? 0.0M) - (sollPos.MengeVerarbeitet ?? 0.0M), 
                                                                                sollPos.MengeArt.GetValueOrDefault(), false);
                // The whole remaining quantity is booked here when it fits, when this is the last
                // candidate (which may then be overbooked), or when fullMenge is set.
                if ((mengeBasisRequired >= menge.MengeBasis) || (i == sollPosns.Count - 1) || fullMenge)
                {
                    result.Add(await AddPalettePos(pal, palPos, fromNve, fromBelegjahr, lp, sollPos, menge));
                    return result;
                }

                //sonst teile Menge auf
                var mengeRequired = menge.Pull(mengeBasisRequired);
                result.Add(await AddPalettePos(pal, palPos, fromNve, fromBelegjahr, lp, sollPos, mengeRequired));
            }
            return result;
        }

        public virtual async Task<MdeBelegPosition> AddPalettePos(PalettenItem pal, PalettenPosItem palPos, long? fromNve, short? fromBelegjahr, LagerplaetzeItem lp, 
            MdeBelegPosition currentSollPosition)
        {
            MdeBelegPosition sollPos =null;
            if (SollBeleg != null)
            {
                var sollPosns = SollBeleg.Positionen.Where(p => p.Artikelnummer == palPos.Artikelnummer && p.AuspraegungID == palPos.AuspraegungID);

                // This takes the first open target position for the article. A suggested position
                // for the same article and variant wins even if it is already fulfilled.
                sollPos = sollPosns.FirstOrDefault(p => p.MengeVerarbeitet.GetValueOrDefault() < p.Menge.GetValueOrDefault());

                //Positionsvorschlag stimmt
                if (currentSollPosition != null && currentSollPosition.Artikelnummer == palPos.Artikelnummer && currentSollPosition.AuspraegungID == palPos.AuspraegungID)
                {
                    sollPos = currentSollPosition;
                }
            }

            return await AddPalettePos(pal , palPos, fromNve, fromBelegjahr, lp, sollPos, palPos.ToMenge());
        }

        /// <summary>
        /// The header position carries no quantity. It records the pallet and the NVE and year it
        /// was scanned with, through one reference.
        /// </summary>
        public virtual MdeBelegPosition AddPaletteKopf(PalettenItem pal, LagerplaetzeItem lp, long? fromNve, short? fromBelegjahr)
        {
            var kopf = new MdeBelegPosition
            {
                Parent = MdeBeleg,
                PosType = MdePositionsType.Begin,
                UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(_settingsService.LocalConnection, 
                null, new MdeBelegPosition().UserDefinedFieldsClassName)
            };
            kopf.SetLagerplatz(lp);
            var refModel = new MdeBelegPositionReferenz() { Parent = kopf };
            kopf.Referenzen.Add(refModel);

            var refPal = new MdeBelegPositionReferenzPal { GescanntMitVersandeinheit = fromNve, GescanntMitBelegJahr = fromBelegjahr};
            refPal.SetPalette(pal);
            refModel.Paletten.Add(refPal);
            return kopf;
        }

        #region Scanning


        /// <summary>
        ///     Insert scanned Positions
        /// </summary>
        /// <param name="mdePos"></param>
        public virtual void AddPosition(MdeBelegPosition mdePos)
        {
            mdePos.MachineID = MdeBeleg.MachineID;
            mdePos.MdeBelPosID = MdeBeleg.GetNextBelPosId();
            mdePos.MdeErfassungEnde = DateTime.Now.StripMilliseconds();
            mdePos.MdeErfassungDauer = (decimal)(mdePos.MdeErfassungEnde.GetValueOrDefault() - mdePos.MdeErfassungBeginn.GetValueOrDefault()).TotalSeconds;
            MdeBeleg.Positionen.Add(mdePos);

            // The restore snapshot is saved in the background without being awaited. Its failures
            // are not seen here, and it may run while the document is still being changed.
            Task.Run(async () =>
            {
                await _erfassungRestoreService.Save(_settingsService.MdeUser.UserName, MdeBeleg);
            });
        }
        #endregion

        #region Kommi

        public virtual MdeBelegPosition StartKommissionierung()
        {
            var startPosMdePosition = new MdeBelegPosition
            {
                PosType = MdePositionsType.Start,
                Parent = MdeBeleg,
                MdeBelPosID = MdeBeleg.GetNextBelPosId(),
                MdeErfassungBeginn = DateTime.Now.StripMilliseconds(),
                MdeErfassungEnde = DateTime.Now.StripMilliseconds(),
                UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(_settingsService.LocalConnection, null, 
                                        new MdeBelegPosition().UserDefinedFieldsClassName)
            };

            startPosMdePosition.MdeErfassungDauer = (decimal)(startPosMdePosition.MdeErfassungEnde.GetValueOrDefault() - startPosMdePosition.MdeErfassungBeginn.GetValueOrDefault()).TotalSeconds;
            MdeBeleg.Positionen.Add(startPosMdePosition);
            return startPosMdePosition;
        }

        public virtual MdeBelegPosition EndKommissionierung(MdeBelegPositionReferenzPal mdePosPal, LadungstraegerItem lt, int ltAnzahl, 
            UserDefinedFieldsCollection fields, LagerplaetzeItem lagerplatzItem, MdePositionsType posType)
        {
            var kommMdeBelegPosition = new MdeBelegPosition
            {
                PosType =  posType,
                Parent = MdeBeleg,
                MdeBelPosID = MdeBeleg.GetNextBelPosId(),
                MdeErfassungBeginn = DateTime.Now.StripMilliseconds(),
                MdeErfassungEnde = DateTime.Now.StripMilliseconds(),
                UserDefinedFields = fields
            };

            // A single main load carrier is attached. A count of zero or less is stored as 1.
            if (lt != null && !string.IsNullOrWhiteSpace(lt.Ladungstraeger))
            {
                kommMdeBelegPosition.Ladungstraeger.Add(new MdeBelegPositionLadungstraeger
                {
                    Parent = kommMdeBelegPosition,
                    Ladungstraeger = lt.Ladungstraeger,
                    Typ = lt.Typ,
                    Anzahl = ltAnzahl > 0 ? ltAnzahl : 1,
                    Gewicht = lt.Gewicht,
                    IstHauptLadungstraeger = true
                });
            }

            kommMdeBelegPosition.MdeErfassungDauer = (decimal)(kommMdeBelegPosition.MdeErfassungEnde.GetValueOrDefault() - kommMdeBelegPosition.MdeErfassungBeginn.GetValueOrDefault()).TotalSeconds;
            kommMdeBelegPosition.SetLagerplatz(lagerplatzItem);
            
            var refModel = new MdeBelegPositionReferenz {Parent = kommMdeBelegPosition};
            refModel.Paletten.Add(mdePosPal);
            kommMdeBelegPosition.Referenzen.Add(refModel);

            MdeBeleg.Positionen.Add(kommMdeBelegPosition);
            return kommMdeBelegPosition;
        }
        #endregion
        
        public virtual async Task<MdeBelegPosition> InitMdebelegPosition(ArtikelItem artItem, ArtikelVariantenItem artVariant, LagerplaetzeItem lagerPlatzItem, MdeBelegPosition suggestedSollPos)
        {
            var belPos = new MdeBelegPosition
            {
                Parent = MdeBeleg,
                MdeErfassungBeginn = DateTime.Now.StripMilliseconds(),
                UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(_settingsService.LocalConnection, null, new MdeBelegPosition().UserDefinedFieldsClassName)
            };

            belPos.SetArtikel(artItem, artVariant, Mengenart);
            // Lock states are refreshed first so the fallback can skip target positions that
            // another user has locked.
            if (SollBeleg != null)
            {
                await SyncSollBelegPositionsStatus(SollBeleg);
                MdeBelegPosition sollPos = null;
                if (suggestedSollPos != null
                    && suggestedSollPos.Artikelnummer == artItem.Artikelnummer 
                    && suggestedSollPos.AuspraegungID == artVariant.AuspraegungID)
                {
                    sollPos = suggestedSollPos;
                }
                else
                {
                    var sollPosns = SollBeleg.Positionen.Where(p => p.Artikelnummer == artItem.Artikelnummer 
                                                    && p.AuspraegungID == artVariant.AuspraegungID 
                                                    && p.MengeVerarbeitet.GetValueOrDefault() < p.Menge.GetValueOrDefault());
                    if (sollPosns.Any())
                        sollPos = sollPosns.FirstOrDefault(p => !p.IsLockedByAnotherUser);
                }
                belPos = await SetSollBelegPosition(belPos, sollPos);
            }

            if (lagerPlatzItem != null)
            {
                belPos.SetLagerplatz(lagerPlatzItem);
                // For a document type with no stock effect, the scanned bin is also stored as the
                // origin bin.
                if(MdeBelegart.Bestandswirkung == 0) 
                    belPos.SetHerkunftLagerplatz(lagerPlatzItem);
            }


            return belPos;
        }

        public virtual async Task<IEnumerable<MdeBelegPosition>> DeletePosition(MdeBelegPosition pos)
        {
            var allPos = MdeBeleg.GetProcessPositions(pos, (PalInPalMode) (short) MdeBelegart.PalInPalWirkung.GetValueOrDefault());
            var res = MdeBeleg.DeletePositions(allPos);
            foreach (var item in res)
            {
                await DeleteGescanntePosition(item);
                // A target position is released only when no remaining position refers to it any
                // more.
                if (item.SollBelegPosition != null && !MdeBeleg.Positionen.Exists(p => p.SollBelegPosition == item.SollBelegPosition))
                {
                    await RelieseSollBelegPosition(item);
                }
            }
            SyncSollBelegMengeVerarbeitet();
            return res;
        }

        /// <summary>
        /// This requires a SollBeleg and a current user; neither is checked for null here.
        /// </summary>
        internal NextSollPositionRequestItem GetNextPositionRequest()
        {
            return new NextSollPositionRequestItem
            {
                Mandant = MdeBeleg.Mandant,
                MachineID = MdeBeleg.MachineID,
                MdeBelID = MdeBeleg.MdeBelID,
                SollBelegMachineId = SollBeleg.MachineID,
                SollBelegMdeBelId = SollBeleg.MdeBelID,
                MdeKennzeichen = SollBeleg.MdeBelegkennzeichen,
                MdeErfasser = _settingsService.MdeUser.UserName,
            };
        }

        public virtual async Task IgnoreCurrentSuggestedPosition(MdeBelegPosition mdePos)
        {
            if (mdePos == null) return;
            if (mdePos.SollBelegPosition == null) return;
            if (SollBeleg?.IsVirtuell == true) return;
            // Property 10027 switches server-side route suggestion on. IgnorePos -1 tells the
            // server to skip this position, and a bin of 0 is sent as -1.
            if (MdeBelegart.GetProperty<short>(10027) == 0) return;
            var request = GetNextPositionRequest();
            request.SollBelegMdeBelPosId = mdePos.SollBelegPosition.MdeBelPosID;
            request.Artikelnummer = mdePos.SollBelegPosition.Artikelnummer;
            request.AuspraegungID = mdePos.SollBelegPosition.AuspraegungID;
            request.IgnorePos = -1;
            request.LagerPlatzId = mdePos.LagerPlatzID == 0 ? -1 : mdePos.LagerPlatzID;
            
            await _sollBelegService.GetNextSollPosition(request);
        }

        /// <summary>
        /// The return values are 0 when no start bin is needed, a bin ID when a preset applies, and
        /// -1 when the user closes the selection.
        /// </summary>
        public virtual async Task<int> GetVorschlagSollPositionLagerplatzId(string title2)
        {
            if (SollBeleg?.IsVirtuell == true)
                return 0;

            if (MdeBelegart.GetProperty<short>(10027) == 0)
                return 0;

            var lagerPlatzId = MdeBelegart.GetProperty<int>(10028);

            // The preset bin from property 10028 is used without asking, except in position lock
            // mode, where the user always confirms a bin.
            if (MdeBelegart.SollbelegSperrModus != (short)SollBelegSperrMode.ModePosition && lagerPlatzId != 0)
                return lagerPlatzId;

            var titleCaption2 = string.Join(AppResources.TrennzeichenPunkt, new List<string>()
            {
                MdeBeleg.Matchcode, MdeBeleg.Empfaenger
            }.Where(a => !string.IsNullOrWhiteSpace(a)).ToArray());
            if(SollBeleg != null)
            titleCaption2 = string.Join(AppResources.TrennzeichenPunkt, new List<string>()
            {
                SollBeleg.Referenznummer,
                SollBeleg.Matchcode, 
                SollBeleg.Empfaenger
            }.Where(a => !string.IsNullOrWhiteSpace(a)).ToArray());

            //open LpSelectPage
            var vm = new LpViewModel(_navigation, this, null, null)
            {
                TitleCaption1 = AppResources.SelectStartLagerplatz,
                TitleCaption2 = titleCaption2,
                InfoText = AppResources.LagerplatzInfoText,
                TipLagerplatzLabelCaption = AppResources.CaptionStartLagerplatz,
                TipLagerplatz = lagerPlatzId != 0 ? await new LagerplatzDataProvider(_navigation).SearchAsync(0, 0, lagerPlatzId.ToString()) : null,
            };
            vm.Kurzbezeichnung = vm.TipLagerplatz?.Kurzbezeichnung;
            vm.LpItem = vm.TipLagerplatz;
            await _navigation.PushAsync(new LpSelectPage(vm));
            var result = (Tuple<LagerplaetzeItem, PalettenItem>)await vm.ClosedTask;
            if (result != null && result.Item1 != null)
                return result.Item1.PlatzID;
            return -1;
        }
        
        protected virtual async Task<MdeBelegPosition> SuggestNextMdePosition(SuggestPositionBehavior suggestPositionBehavior)
        {
            if (suggestPositionBehavior == null)
                suggestPositionBehavior = new SuggestPositionBehavior();

            // Without an explicit start, the route continues from the bin of the last position
            // that has one, and otherwise from the start point chosen earlier.
            if (suggestPositionBehavior.LagerplatzIdStartPoint == 0)
            {
                var lastLagerplatzId = MdeBeleg.Positionen.Exists(a => a.LagerPlatzID != 0) ? MdeBeleg.Positionen.FindLast(a => a.LagerPlatzID != 0).LagerPlatzID : 0;
                suggestPositionBehavior.LagerplatzIdStartPoint = lastLagerplatzId != 0 ? lastLagerplatzId : LagerplatzIdStartPoint;
            }

            var mdePos = new MdeBelegPosition
            {
                Parent = MdeBeleg,
                MdeErfassungBeginn = DateTime.Now.StripMilliseconds(),
                MengeArt = (ArtikelMengenart)(MdeBelegart.MengeArt == -1 ? 0 : (short)MdeBelegart.MengeArt),
                Artikelnummer = suggestPositionBehavior.Artikelnummer,
                AuspraegungID = suggestPositionBehavior.AuspraegungId
            };
            mdePos.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(_settingsService.LocalConnection, null, mdePos.UserDefinedFieldsClassName);

            if (suggestPositionBehavior.NewPositionNeeded)
                return mdePos;

            var getNextResponse = 
                await GetNextSollPositions(suggestPositionBehavior);

            // A non-null response means the server route is active. Its first entry, or else the
            // requested target position, is cloned with its quantity reset. Bin -1 makes
            // SuggestLagerplatz ask the user.
            if (getNextResponse != null)
            {
                var nextPosition = getNextResponse.Any() ? getNextResponse.FirstOrDefault() : null;
                // SollBeleg is read here without a null check. Only a null target gives
                // GetNextSollPositions a non-null result here when SollBeleg is null.
                var sollPos = SollBeleg.Positionen.Find(a => a.MdeBelPosID == (nextPosition != null ? nextPosition.MdeBelPosID : suggestPositionBehavior.SollbelegMdeBelPosId));
                if (sollPos == null)
                    return mdePos;

                mdePos = sollPos.Clone(true);
                mdePos.Parent = MdeBeleg;
                mdePos.MdeErfassungBeginn = DateTime.Now.StripMilliseconds();
                mdePos.LagerPlatzID = nextPosition != null ? nextPosition.LagerplatzID.GetValueOrDefault() : -1;
                mdePos.ResetMenge();
                mdePos.SollBelegPosition = sollPos;
                await LockSollBelegPosition(mdePos.SollBelegPosition);
                return mdePos;
            }

            if (SollBeleg == null)
                return mdePos;

            // Without a server route, the next open target position is chosen locally. If it
            // cannot be locked, null is returned.
            var spinnPos = await SpinnSollPositionen(suggestPositionBehavior);
            if (spinnPos == null)
            {
                var newPos = new MdeBelegPosition
                {
                    Parent = MdeBeleg,
                    MdeErfassungBeginn = DateTime.Now.StripMilliseconds(),
                    MengeArt = (ArtikelMengenart)(MdeBelegart.MengeArt == -1 ? 0 : (short)MdeBelegart.MengeArt),
                    Artikelnummer = suggestPositionBehavior.Artikelnummer,
                    AuspraegungID = suggestPositionBehavior.AuspraegungId
                };
                newPos.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(_settingsService.LocalConnection, null, new MdeBelegPosition().UserDefinedFieldsClassName);
                return newPos;
            }

            mdePos = spinnPos.Clone(true);
            mdePos.Parent = MdeBeleg;
            mdePos.MdeErfassungBeginn = DateTime.Now.StripMilliseconds();
            mdePos.ResetMenge();
            var ok = await LockSollBelegPosition(spinnPos);
            if (ok)
                mdePos.SollBelegPosition = spinnPos;
            else
                mdePos = null;
            return mdePos;
        }

        /// <summary>
        /// Search order: the requested article (preferring the given target position ID), then from
        /// the last scanned target position onward by list index, then by ID, and finally the first
        /// free position that can be locked.
        /// </summary>
        protected async Task<MdeBelegPosition> SpinnSollPositionen(SuggestPositionBehavior suggestPositionBehavior)
        {
            await SyncSollBelegPositionsStatus(SollBeleg);
            
            MdeBelegPosition tmpSollPos = null;
            if (!string.IsNullOrWhiteSpace(suggestPositionBehavior?.Artikelnummer))
            {
                var sollPositionen = SollBeleg.Positionen.Where(p => p.Artikelnummer == suggestPositionBehavior.Artikelnummer 
                                                                    && p.AuspraegungID == suggestPositionBehavior.AuspraegungId 
                                                                    && (string.IsNullOrWhiteSpace(p.BearbeitetVon)
                                                                        || p.BearbeitetVon == _settingsService.MdeUser.UserName)
                                                                    && (p.SperrStatus == 0 || p.InBearbeitung == _settingsService.MdeUser.UserName));
                if (suggestPositionBehavior.SollbelegMdeBelPosId != 0 && (sollPositionen.Any(a => a.MdeBelPosID == suggestPositionBehavior.SollbelegMdeBelPosId)))
                    tmpSollPos = sollPositionen.FirstOrDefault(a => a.MdeBelPosID == suggestPositionBehavior.SollbelegMdeBelPosId);
                else
                    tmpSollPos = sollPositionen.FirstOrDefault();
            }
            if (tmpSollPos != null)
                return tmpSollPos;

            var lastPos = MdeBeleg.PositionenFlattern().LastOrDefault(a => a.PosType == MdePositionsType.Normal);
            MdeBelegPosition lastSollPos = null;
            if (lastPos != null)
                lastSollPos = lastPos.SollBelegPosition;

            if (lastSollPos == null)
                lastSollPos = MdeBeleg.PositionenFlattern().LastOrDefault(a => a.PosType == MdePositionsType.Normal && a.SollBelegPosition != null);

            MdeBelegPosition sollPos = null;
            if (lastSollPos != null)
            {
                var index = SollBeleg.Positionen.IndexOf(lastSollPos);
                if (index >= 0 && SollBeleg.Positionen.Count - 1  >= index)
                {
                    sollPos = SollBeleg.Positionen.Find(p => SollBeleg.Positionen.IndexOf(p) >= index
                                                        && p.MengeVerarbeitet.GetValueOrDefault() < p.Menge
                                                        && (string.IsNullOrWhiteSpace(p.BearbeitetVon) || p.BearbeitetVon == _settingsService.MdeUser.UserName)
                                                        && (string.IsNullOrEmpty(p.InBearbeitung) || p.InBearbeitung == _settingsService.MdeUser.UserName));
                }

                if (sollPos == null)
                    sollPos = SollBeleg.Positionen.Find(p => p.MdeBelPosID >= lastSollPos.MdeBelPosID && p.MengeVerarbeitet.GetValueOrDefault() < p.Menge
                                                                && (string.IsNullOrWhiteSpace(p.BearbeitetVon) || p.BearbeitetVon == _settingsService.MdeUser.UserName)
                                                                && (string.IsNullOrEmpty(p.InBearbeitung) || p.InBearbeitung == _settingsService.MdeUser.UserName));
            }

            if (sollPos != null)
                return sollPos;

            for (var i = 0; i < SollBeleg.Positionen.Count; i++)
            {
                tmpSollPos = SollBeleg.Positionen[i];

                //auf eine Sollposition gelockt ist|| ist in Bearbeitung bei jemand
                if (!string.IsNullOrWhiteSpace(tmpSollPos.BearbeitetVon) && tmpSollPos.BearbeitetVon != _settingsService.MdeUser.UserName)
                    continue;
                //check ob itSollbeleg gesperrt ist
                if (tmpSollPos.SperrStatus != 0 && string.IsNullOrEmpty(tmpSollPos.InBearbeitung))
                    continue;

                if (tmpSollPos.SperrStatus != 0 && tmpSollPos.InBearbeitung != _settingsService.MdeUser.UserName)
                    continue;
                
                // Menge is nullable, and a null Menge fails the earlier filters but passes this
                // check, so such a position may be suggested.
                if (tmpSollPos.MengeVerarbeitet.GetValueOrDefault() >= tmpSollPos.Menge)
                    continue;

                // The lock is taken silently; a position locked in the meantime is skipped, not
                // reported.
                var ok = await LockSollBelegPosition(tmpSollPos, true);
                if (!ok)
                    continue;
                return tmpSollPos;
            }
            return null;
        }

        protected async Task<LagerplaetzeItem> SuggestLagerplatz(MdeBelegPosition mdePos)
        {
            // Property 10019: 1 reuses the last bin only if it has no dimensions, and 2 always
            // reuses it.
            var anzeigeVorschlagLagerplatzModus = MdeBelegart.GetProperty<short>(10019);
            if (anzeigeVorschlagLagerplatzModus > 0)
            {
                var lastBelPosition = MdeBeleg.Positionen.FindLast(p => p.PosType == MdePositionsType.Normal);
                if (lastBelPosition != null)
                {
                    var lastPosMdeIsValid = false;
                    if (anzeigeVorschlagLagerplatzModus == 2) lastPosMdeIsValid = true;
                    if (anzeigeVorschlagLagerplatzModus == 1 && lastBelPosition.Lagerplatz != null)
                    {
                        lastPosMdeIsValid = lastBelPosition.Lagerplatz.Dimension1 == 0 && lastBelPosition.Lagerplatz.Dimension2 == 0 && lastBelPosition.Lagerplatz.Dimension3 == 0;
                    }

                    if (lastPosMdeIsValid)
                    {
                        return lastBelPosition.Lagerplatz;
                    }
                }
            }

            if (MdeBelegart.VorschlagLagerplatzBool)
            {
                if (MdeBelegart.Bestandswirkung > 0)
                {
                    if (MdeBelegart.DefaultZiellagerplatzID > 0)
                    {
                        var lp = await new LagerplatzDataProvider(_navigation).Get(MdeBelegart.DefaultZiellagerplatzID.GetValueOrDefault());
                        if (lp != null)
                            return lp;
                    }
                }
                else
                {
                    if (MdeBelegart.DefaultEntnahmeLagerplatzID > 0)
                    {
                        var lp = await new LagerplatzDataProvider(_navigation).Get(MdeBelegart.DefaultEntnahmeLagerplatzID.GetValueOrDefault());
                        if (lp != null)
                            return lp;
                    }
                }

                if (mdePos.LagerPlatzID > 0)
                {
                    var lp = await new LagerplatzDataProvider(_navigation).Get(mdePos.LagerPlatzID);
                    if (lp != null)
                        return lp;
                }
                else
                {
                    // -1 marks that the user must pick a bin. It is reset to 0 so the picker
                    // appears only once.
                    if (mdePos.LagerPlatzID == -1)
                    {
                        mdePos.LagerPlatzID = 0;
                        return null;    //Show LpSelectPage
                    }
                }

                if (mdePos.SollBelegPosition != null)
                {
                    if (mdePos.SollBelegPosition.LagerPlatzID > 0 && mdePos.SollBelegPosition.Lagerplatz == null)
                    {
                        mdePos.SollBelegPosition.Lagerplatz = await new LagerplatzDataProvider(_navigation).Get(mdePos.SollBelegPosition.LagerPlatzID);
                    }
                    return mdePos.SollBelegPosition.Lagerplatz;
                }
            }

            if (mdePos.LagerPlatzID > 0)
            {
                var lp = await new LagerplatzDataProvider(_navigation).Get(mdePos.LagerPlatzID);
                if (lp != null)
                    return lp;
            }
            else
            {
                if (mdePos.LagerPlatzID == -1)
                {
                    mdePos.LagerPlatzID = 0;
                    return null;    //Show LagerplatzSelectPage
                }
            }

            return null;
        }

        public virtual async Task<MdeBelegPosition> SuggestNextPosition(SuggestPositionBehavior suggestPositionBehavior)
        {
            var mdePos = await SuggestNextMdePosition(suggestPositionBehavior);
            if (mdePos == null)
                return null;

            var suggestedLp = await SuggestLagerplatz(mdePos);
            if (suggestedLp != null)
                mdePos.SetLagerplatz(suggestedLp);

            return mdePos;
        }

        public virtual Task<bool> ValidateEvent(BelegartenSubmitEvents eventName, string input, MdeBelegPosition pos = null)
        {
            return _belegartenEventsService.ProcessEvent(this, eventName, pos, input);
        }

        public virtual Task<bool> ValidateEvent(MdeBelegartenEventRequest request)
        {
            return _belegartenEventsService.ProcessEvent(request);
        }
        public virtual Task<MdeBelegartenEventRequest> ProcessUserInputEvent(MdeBelegartenEventRequest request)
        {
            return _belegartenEventsService.ProcessUserInputEvent(request);
        }
        public virtual Task<MdeBelegartenEventRequest> ProcessUserInputEvent(BelegartenUserInputEvents eventName, string input, MdeBelegPosition pos = null)
        {
            return _belegartenEventsService.ProcessUserInput(this, eventName, pos, input);
        }

        public virtual Task<MdeBelegartenEventRequest> ProcessInitFieldEvent(MdeBelegartenEventRequest request)
        {
            return _belegartenEventsService.ProcessInitFieldEvent(request);
        }

        public virtual Task<MdeBelegartenEventRequest> ProcessInitFieldEvent(BelegartenInitFieldEvents eventName, string input, MdeBelegPosition pos = null)
        {
            return _belegartenEventsService.ProcessInitField(this, eventName, pos, input);
        }

        protected virtual async Task<bool> RequestSollBeleg(MdeBeleg mdebeleg)
        {
            // This loads the target referenced by a saved document. It fails when the server
            // returns nothing.
            if (!mdebeleg.IstSollBelegBool) return true;
            var sollbeleg = await new MdeBelegDataProvider(_navigation).GetSollBeleg(mdebeleg.ReferenzSessionId.GetValueOrDefault(), mdebeleg.ReferenzMachineId, mdebeleg.ReferenzMdeBelId.GetValueOrDefault());
            if (sollbeleg == null) return false;
            SollBeleg = sollbeleg;
            return true;
        }

        protected virtual async Task<bool> RequestSollBeleg(bool keepPreviousSollBeleg)
        {
            if (MdeBelegart.IstSollBelegBool)
            {
                return await RequestSollBelegInternal(keepPreviousSollBeleg);
            }
            else
            {
                // For online production types that start with a virtual document, a parts-list
                // target is requested. A result without a document type counts as success but sets
                // no target.
                if (MdeBelegart.OnlineProduktionModus == OnlineProduktionModus.Disabled ||
                    MdeBelegart.OnlineProduktionModus == OnlineProduktionModus.StartWithoutVirtuellbeleg)
                    return true;
#if OTHER_VERSION // RequestSollBelegPpsStueckliste (virtual parts-list document) exists nowhere
                var sollbeleg = await RequestSollBelegPpsStueckliste(true, false, false, null, null, null, null);
                if (sollbeleg == null) return false;
                if (!string.IsNullOrEmpty(sollbeleg.MdeBelegart))
                    SollBeleg = sollbeleg;
#endif
                return true;
            }
        }

        private async Task<bool> RequestSollBelegInternal(bool keepPreviousSollBeleg)
        {
            if (!MdeBelegart.IstSollBelegBool) return true;

            // In this mode the previous target is kept. Positions still open are freed from this
            // user, and its loaded quantities take in what has been captured.
            if (MdeBelegart.MultiBelegModus == MultiBelegMode.KeinBelegUebernehmen && SollBeleg != null)
            {
                foreach (var sPos in this.SollBeleg.PositionenFlattern().Where(a => !a.Fullfilled && !a.IsLockedByAnotherUser))
                    sPos.BearbeitetVon = null;
                if (keepPreviousSollBeleg)
                {
                    UpdateSollbelegMengeVerarbeitetLoaded();
                    if (!await LockSollBeleg(SollBeleg.SessionID, SollBeleg.MachineID, SollBeleg.MdeBelID))  //sperren wenn erfolgreich weiter, oder erneut auswahl 
                        return false;
                    return true;
                }
            }

            var itemTemplate = Application.Current.Resources["SollBeleg"] as DataTemplate;
            var viewModel = new SelectItemBaseViewModel<MdeBelegListItem>(_navigation, itemTemplate)
            {
                Title = _settingsService.GetTranslation(MdeBelegart.Bezeichnung),
                Title2 = _settingsService.MdeUser.UserName,
                IsPullToRefreshEnabled = true,
            };

            var searchCaption = _settingsService.GetTranslation(MdeBelegart.LabelCaptionSearchField);
            if (string.IsNullOrEmpty(searchCaption))
            {
                if (MdeBelegart.IstEKBelegBool)
                    searchCaption = AppResources.CaptionEinkaufsbeleg;
                else if (MdeBelegart.IstVKBelegBool)
                    searchCaption = AppResources.CaptionVerkaufsbeleg;
                else if (MdeBelegart.IstLagerbewegungBool)
                    searchCaption = AppResources.CaptionLagerbeleg;
                else if (MdeBelegart.IstPPSBool)
                    searchCaption = AppResources.CaptionFertigungsauftrag;
                else if (MdeBelegart.ZeiterfassungModusCheckValue != ZeitErfassungsModus.Aus)
                    searchCaption = AppResources.CaptionFertigungsauftrag;
                else
                    searchCaption = AppResources.CaptionBeleg;
            }

            viewModel.SearchCaption = searchCaption;
            viewModel.GetExpression = async () =>
            {
                return await new MdeBelegDataProvider(_navigation).GetSollbelege(MdeBelegart, _settingsService.MdeUser.UserName);
            };

            viewModel.FilterExpression = () =>
            {
                try
                {
                    return string.IsNullOrWhiteSpace(viewModel.Filter) ? 
                        viewModel.Data : 
                        viewModel.Data.Where(b => (b.Feld1 ?? "").ToLower().Contains(viewModel.Filter.ToLower()) ||
                                                    (b.Feld2 ?? "").ToLower().Contains(viewModel.Filter.ToLower()) ||
                                                    (b.Feld3 ?? "").ToLower().Contains(viewModel.Filter.ToLower()) ||
                                                    (b.Feld4 ?? "").ToLower().Contains(viewModel.Filter.ToLower()) ||
                                                    (b.Feld5 ?? "").ToLower().Contains(viewModel.Filter.ToLower()) ||
                                                     b.ReferenzBelID.ToString().ToLower() == viewModel.Filter.ToLower() ||
                                                     b.ReferenzVorID.ToString().ToLower() == viewModel.Filter.ToLower() ||
                                                     b.MdeBelID.ToString().ToLower() == viewModel.Filter.ToLower());
                }
                catch (Exception e)
                {
                    new MdeBaseViewModel(_navigation).ShowError(e.Message);
                    return viewModel.Data;
                }
            };

            viewModel.SubmitCommand = new AsyncCommand(async () =>
            {
                try
                {
                    var response = await ProcessUserInputEvent(BelegartenUserInputEvents.UserInputSollBeleg, viewModel.Filter, null);
                    if (response != null && response.SollMdeBelID != null)
                    {
                        //Click on QR - and SollBelegNummer is contained in response
                        var bel = viewModel.Data.Where(a => a.MdeBelID == response.SollMdeBelID);
                        viewModel.ListSource.Clear();
                        viewModel.ListSource.AddRange(bel, NotifyCollectionChangedAction.Add);
                    }

                    if (response != null && !string.IsNullOrWhiteSpace(response.Output))
                    {
                        //SollBelegnummer-Format not found in barcode
                        viewModel.Filter = response.Output;
                        await viewModel.FilterCommand.ExecuteAsync();
                    }
                    else
                    {
                        await viewModel.FilterCommand.ExecuteAsync();
                        //falls nur ein Beleg gefunden wird, brauch kein Benutzereingabe, ansonsten im Detailsbildschrim 
                        if (viewModel.ListSource.Count == 1 && MdeBelegart.IstEmpfaengerAutoBestaetigenBool)
                        {
                            var result = viewModel.ListSource[0];
                            //Bei Empfangsbeleg: falls nur ein Empfangsbeleg wird alles automatisch bestätigt

                            //hier barcode in falscher Reihenfolge im control eingegeben wird, SollBelegEvent gibt false zurück
                            if (!await ValidateEvent(BelegartenSubmitEvents.SubmitSollBeleg, result.MdeBelID.ToString(), null))
                            {
                                viewModel.Filter = null;
                                await viewModel.GetDataCommand.ExecuteAsync();
                            }
                            else
                            {
                                //die Barcode wird im control eingegeben
                                if (!await LockSollBeleg(result.SessionID, result.MachineID, result.MdeBelID))   //sperren wenn erfolgreich weiter, oder erneut auswahl 
                                    {  } //do nothing, the user is still on the Seacrh page
                                    else
                                    {
                                        viewModel._taskCompletionSource.SetResult(result);
                                        await _navigation.PopAsync();
                                    }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    new MdeBaseViewModel(_navigation).ShowError(ex.Message);
                }
            });

            var submitted = false;
            viewModel.SubmitItem = async o =>   //submit with touch
            {
                try
                {
                    //hier barcode in falscher Reihenfolge im control eingegeben wird, SollBelegEvent gibt false zurück
                    if (o is MdeBelegListItem item && !await ValidateEvent(BelegartenSubmitEvents.SubmitSollBeleg, item.MdeBelID.ToString(), null))
                    {
                        viewModel.Filter = null;
                        viewModel.SubmitCanceledCommand?.Execute(null);
                        await viewModel.GetDataCommand.ExecuteAsync();
                        return;
                    }

                    //die Barcode wird im control eingegeben
                    if (o is MdeBelegListItem item2 && !await LockSollBeleg(item2.SessionID, item2.MachineID, item2.MdeBelID))   //sperren wenn erfolgreich weiter, oder erneut auswahl 
                    {
                        return;
                    }
                    // A second tap or back press while the list is popping is ignored.
                    if (submitted) return;
                    submitted = true;
                    await _navigation.PopAsync();
                    // The page is popped before the result is set so the awaiting caller continues
                    // on the list's parent page.
                    viewModel._taskCompletionSource.SetResult(o as MdeBelegListItem);
                }
                catch (Exception ex)
                {
                    new MdeBaseViewModel(_navigation).ShowError(ex.Message);
                }
            };

            var sollBelegItem = await _navigation.NavigateToListSearchable(viewModel, false);
            if (sollBelegItem == null)
                return false;

            var sollBeleg = await new MdeBelegDataProvider(_navigation).GetSollBeleg(sollBelegItem.SessionID, sollBelegItem.MachineID, sollBelegItem.MdeBelID);
            if (sollBeleg == null) return false;
            SollBeleg = sollBeleg;

            // Positions without a bin fall back to their origin bin, so bin suggestion and routing
            // have a place to work from.
            foreach(var pos in SollBeleg.Positionen)
            {
                if(pos.LagerPlatzID == 0 && pos.HerkunftsLPKennung.GetValueOrDefault() > 0)
                {
                    pos.LagerPlatzID = pos.HerkunftsLPKennung.GetValueOrDefault();
                }
            }

            return true;
        }

        internal bool SollbelegVirtual()
        {
            return SollBeleg != null && !IsSollBelegLockRequired();
        }

        /// <summary>
        /// Online production and online receipt types use virtual targets, which are never locked.
        /// </summary>
        bool IsSollBelegLockRequired()
        {
            if (MdeBelegart.OnlineProduktionModus != OnlineProduktionModus.Disabled) return false;
            if (MdeBelegart.OnlineAbfBelegModus > 0) return false;
            return true;
        }

        protected virtual async Task<bool> LockSollBeleg(int sessionId, string machineId, long mdebelId)
        {
            bool ok = true;
            if (mdebelId == 0) return ok;
            if (!IsSollBelegLockRequired()) return ok;
            if (MdeBelegart.SollbelegSperrModus.GetValueOrDefault() == (short)SollBelegSperrMode.None) return ok;
            // In position mode the whole document is not locked; each position is locked on its
            // own.
            if (MdeBelegart.SollbelegSperrModus == (short)SollBelegSperrMode.ModePosition) return ok;
            ok = await _sollBelegService.LockSollBeleg(sessionId, machineId, mdebelId);
            return ok;
        }

        public virtual async Task<bool> LockSollBelegPosition(MdeBelegPosition sollBelPos, bool silent = false)
        {
            bool ok = true;
            if (!IsSollBelegLockRequired()) return ok;
            if (sollBelPos == null) return ok;
            if (MdeBelegart.SollbelegSperrModus.GetValueOrDefault() == (short)SollBelegSperrMode.None) return ok;
            if (MdeBelegart.SollbelegSperrModus == (short)SollBelegSperrMode.ModeBeleg) return ok;
            ok = await _sollBelegService.LockSollBelegPosition(sollBelPos, silent);
            return ok;
        }

        public virtual async Task RelieseUnusedLockedSollbelege(MdeBeleg beleg, bool silent = false)
        {
            if (!IsSollBelegLockRequired()) return;
            if (!MdeBelegart.IstSollBelegBool) return;
            if (MdeBelegart.SollbelegSperrModus.GetValueOrDefault() == (short)SollBelegSperrMode.None) return;
            await _sollBelegService.RelieseUnusedLockedSollbelege(beleg, silent);
        }

        protected virtual async Task RelieseSollBeleg(MdeBeleg sollBeleg, bool silent = false)
        {
            if (!IsSollBelegLockRequired()) return;
            if (sollBeleg == null) return;
            if (MdeBelegart.SollbelegSperrModus.GetValueOrDefault() == (short)SollBelegSperrMode.None) return;
            if (MdeBelegart.SollbelegSperrModus == (short)SollBelegSperrMode.ModeBeleg)
                await _sollBelegService.RelieseSollBeleg(sollBeleg, silent);
            if (MdeBelegart.SollbelegSperrModus == (short)SollBelegSperrMode.ModePosition)
                await _sollBelegService.RelieseSollBelegPositionen(sollBeleg, silent); 
        }

        public virtual async Task RelieseSollBelegPosition(MdeBelegPosition sollBelPos, bool silent = false)
        {
            if (!IsSollBelegLockRequired()) return;
            if (sollBelPos == null) return;
            if (MdeBelegart.SollbelegSperrModus.GetValueOrDefault() == (short)SollBelegSperrMode.None) return;
            if (MdeBelegart.SollbelegSperrModus == (short)SollBelegSperrMode.ModePosition)
                await _sollBelegService.RelieseSollBelegPosition(sollBelPos, silent);
        }

        /// <summary>
        /// Update Positions.Referenzen.MdeBelPosId to .SollBelegPosition.MdeBelPosId -> Ziel ist es um Position in Sage wieder zu finden
        /// </summary>
        protected virtual void UpdateSollbelegReferences()
        {
            if (SollBeleg == null) return;
            //wenn Sollbeleg nicht vorhanden ist: dann wird Position nicht bestätigt -> Also null
            if (!SollBeleg.PositionenFlattern().SelectMany(a => a.Referenzen).Any())
                return;

            // This spreads each position's quantity over the open references of its target
            // position, ordered by ReferenzBelPosID. For example, 30 over references with 20 and
            // 25 open gives 20 and 10. Whatever is left over goes to the last reference.
            foreach (var pos in MdeBeleg.Positionen.Where(a => a.SollBelegPosition != null))
            {
                /* Backup: Chargen ex. Werte müssen erstmal gesichert werden, weil sie beim erneuten UpdateSollbelegReferences() 
                   sonst verloren gehen
                */
                var chargenExRefs = pos.Referenzen.SelectMany(a => a.Chargen).ToList();

                var zw = pos.MengenCalculator;
                var sollPos = pos.SollBelegPosition;

                pos.SollbelegBelPosId = pos.SollBelegPosition.MdeBelPosID;

                //Verteilung der Menge auf Sollbeleg
                var menge = pos.Menge ?? 0.0M;
                var restMenge = pos.ToMengePosition();
                var collies = pos.Referenzen.SelectMany(a => a.Collies).ToList();

                // Referenzen[0] must exist; SetSollBelegPosition makes sure of that for positions
                // linked to a target.
                var palette = pos.Referenzen[0].Paletten.FirstOrDefault();
                pos.Referenzen.Clear();

                foreach (var refPos in sollPos.Referenzen.Where(r => r.RestMenge > 0).OrderBy(r => r.ReferenzBelPosID))
                {
                    var refPosSollbeleg = new MdeBelegPositionReferenz()
                    {
                        Parent = pos,
                        Collies = collies
                    };
                    refPosSollbeleg.SetSollReferenz(refPos);
                    pos.Referenzen.Add(refPosSollbeleg);
                    // With a single reference, everything goes to it even beyond its open amount.
                    if (menge <= refPos.RestMenge || sollPos.Referenzen.Count == 1)
                    {
                        //zuweisen
                        refPosSollbeleg.SetMenge(restMenge);
                        refPos.MengeVerarbeitet = refPos.MengeVerarbeitet + menge;
                        menge = 0.0M;
                    }
                    else
                    {
                        //aufteilen
                        var reqMenge = zw.GetMengeBasis(refPos.RestMenge, pos.MengeArt.GetValueOrDefault(), false);
                        var mengeAllocated = restMenge.Pull(reqMenge);
                        refPosSollbeleg.SetMenge(mengeAllocated);
                        refPos.MengeVerarbeitet = refPos.MengeVerarbeitet + refPosSollbeleg.Menge;
                        menge -= refPosSollbeleg.Menge ?? 0.0M;
                    }

                    //Paletten
                    if (palette != null)
                    {
                        var pa = palette.Clone();
                        pa.MengeBasis = refPosSollbeleg.MengeBasis;
                        pa.Menge = refPosSollbeleg.Menge;
                        refPosSollbeleg.Paletten.Add(pa);
                    }

                    //no more scanned Menge left
                    if (menge == 0.0M)
                    {
                        break;
                    }
                }

                if (menge > 0.0M)
                {
                    var sollRef = sollPos.Referenzen[sollPos.Referenzen.Count - 1];
                    var refPosSollbeleg = pos.Referenzen.Find(a => a.ReferenzBelPosID == sollRef.ReferenzBelPosID && a.ReferenzBelPosStID == sollRef.ReferenzBelPosStID);
                    if (refPosSollbeleg == null)
                    {
                        refPosSollbeleg = new MdeBelegPositionReferenz()
                        {
                            Parent = pos,
                            Collies = collies
                        };
                        pos.Referenzen.Add(refPosSollbeleg);

                        refPosSollbeleg.SetSollReferenz(sollRef);
                    }

                    var newMenge = refPosSollbeleg.ToMengePosition();
                    newMenge.Merge(restMenge);

                    refPosSollbeleg.SetMenge(newMenge);

                    if (!refPosSollbeleg.Paletten.Any())
                    {
                        if (palette != null)
                        {
                            var pa = palette.Clone();
                            pa.MengeBasis = refPosSollbeleg.MengeBasis;
                            pa.Menge = refPosSollbeleg.Menge;
                            refPosSollbeleg.Paletten.Add(pa);
                        }
                    }

                    sollRef.MengeVerarbeitet = sollRef.MengeVerarbeitet + menge;
                }

                //Chargen
                foreach (var ch in pos.Referenzen.SelectMany(a => a.Chargen))
                {
                    var chExRef = chargenExRefs.Find(a => a.Charge.ToLower() == ch.Charge.ToLower());
                    if (chExRef != null)
                    {
                        ch.Verfallsdatum = chExRef.Verfallsdatum;
                        ch.ChargeExtern = chExRef.ChargeExtern;
                        ch.Analysen.AddRange(chExRef.Analysen);
                    }
                }
            }
        }

        /// <summary>
        ///     Refresh last MdeGeraet Usage Detail via WebService. MdeGeraet is indicated by MachineId
        /// </summary>
        public virtual async Task RefreshMdeGeraeteUsageDetails(string mdeBelegart = null)
        {
            await _mdegeraeteService.RefreshUsageDetails(_settingsService.DeviceService.MachineId(),
                _settingsService.AppName, _settingsService.MdeUser.UserName, mdeBelegart);
        }

        public virtual async Task ClearUnusedGescanntePositionen(MdeBeleg beleg)
        {
            if (MdeBelegart.GetProperty<bool>(10059))
                return;
            
            var item = new GescanntePositionItem()
            {
                Mandant = beleg.Mandant,
                MachineID = beleg.MachineID,
            };
            await _mdeBelegService.ClearUnusedGescanntePositionen(item);
        }

        public virtual async Task DeleteGescanntePosition4Beleg(MdeBeleg beleg)
        {
            if (MdeBelegart.GetProperty<bool>(10059))
                return;

            var item = new GescanntePositionItem()
            {
                Mandant = beleg.Mandant,
                MachineID = beleg.MachineID,
                MdeBelID = beleg.MdeBelID
            };
            await _mdeBelegService.DeleteGescanntePositionen4Beleg(item);
        }

        public virtual async Task DeleteGescanntePosition(MdeBelegPosition pos)
        {
            if (MdeBelegart.GetProperty<bool>(10059))
                return;

            var gespsns = pos.ToGescanntePositionItems();
            foreach (var gpos in gespsns)
            {
                gpos.MdeBelegKennzeichen = MdeBelegart.Kennzeichen;
                gpos.IstLagerUmbuchung = MdeBelegart.IstLagerumbuchungBool;
                gpos.Bestandswirkung = MdeBelegart.Bestandswirkung;
            }      
            await _mdeBelegService.DeleteGescanntePositionen(gespsns);
        }

        public virtual async Task InsertGescanntePosition(MdeBelegPosition pos)
        {
            if (MdeBelegart.GetProperty<bool>(10059))
                return;

            var gespsns = pos.ToGescanntePositionItems();
            foreach(var gpos in gespsns)
            {
                gpos.MdeBelegKennzeichen = MdeBelegart.Kennzeichen;
                gpos.IstLagerUmbuchung = MdeBelegart.IstLagerumbuchungBool;
                if (gpos.IstLagerUmbuchung && pos.HerkunftsLPKennung != null)
                    gpos.LagerPlatzId = pos.HerkunftsLPKennung.GetValueOrDefault();
                gpos.Bestandswirkung = MdeBelegart.Bestandswirkung;
            }
            await _mdeBelegService.InsertGescanntePositionen(gespsns);
        }

        public virtual void SyncSollBelegMengeVerarbeitet()
        {
            if (SollBeleg == null) return;
            foreach (var pos in SollBeleg.PositionenFlattern())
            {
                // The server value loaded first is kept as the baseline. Processed quantities are
                // rebuilt from it each time, so repeated calls do not add the same amount twice.
                pos.MengeVerarbeitetLoaded = pos.MengeVerarbeitetLoaded ?? (pos.MengeVerarbeitet ?? 0.0M);
                pos.MengeVerarbeitet = pos.MengeVerarbeitetLoaded;
            }
            
            foreach (var pos in MdeBeleg.PositionenFlattern().Where(a => a.SollBelegPosition != null))
            {
                pos.SollBelegPosition.MengeVerarbeitet = pos.SollBelegPosition.MengeVerarbeitet + 
                                                        pos.MengenCalculator.GetMenge(pos.MengeBasis ?? 0.0M, pos.SollBelegPosition.MengeArt.GetValueOrDefault(), false);
            }
        }

        public void AddToChargenStack(string key, List<MdeBelegPositionReferenzCh> chargen)        
        {
            // The sign of properties 10095 and 10094 is ignored; only the absolute value picks the
            // mode.
            var chargenModus = (VorschlagValuesLastPositionMode) Math.Abs(this.MdeBelegart.GetProperty<short>(10095));
            var chargenAnalyseModus = (VorschlagValuesLastPositionMode) Math.Abs(this.MdeBelegart.GetProperty<short>(10094));
            if (chargenModus == VorschlagValuesLastPositionMode.AUS && chargenAnalyseModus == VorschlagValuesLastPositionMode.AUS) return;

            if (!ChargenStack.Keys.Any(a => a == key))
                ChargenStack.Add(key, new List<MdeBelegPositionReferenzCh>());

            chargen.ForEach(a => this.ChargenStack[key].Add(a));
        }

        public void AddToLadungstraegerStack(string key, List<MdeBelegPositionLadungstraeger> lts)
        {
            var ladungstraegerModus = (VorschlagValuesLastPositionMode) Math.Abs(this.MdeBelegart.GetProperty<short>(10108));
            if (ladungstraegerModus == VorschlagValuesLastPositionMode.AUS) return;
            if (!LadungstraegerStack.Keys.Any(a => a == key)) LadungstraegerStack.Add(key, new List<MdeBelegPositionLadungstraeger>());
            // Unlike batches, which accumulate, load carriers replace the entries for the key.
            LadungstraegerStack[key].Clear();
            lts.ForEach(a => this.LadungstraegerStack[key].Add(a));
        }

        public IEnumerable<MdeBelegPositionLadungstraeger> GetLadungstraegerFromStack(string key)
        {
            if (!LadungstraegerStack.Any() || string.IsNullOrWhiteSpace(key)) return null;

            var ladungstraegerModus = (VorschlagValuesLastPositionMode) Math.Abs(this.MdeBelegart.GetProperty<short>(10108));
            if (ladungstraegerModus == VorschlagValuesLastPositionMode.AUS) return null;

            switch (ladungstraegerModus)
            {
                case VorschlagValuesLastPositionMode.ARTICLE:
                    {
                        // In article mode, the stored keys must be lower case to match.
                        if (!LadungstraegerStack.Keys.Any(a => a == key.ToLower()))
                            return null;

                        return LadungstraegerStack[key.ToLower()];
                    }
                case VorschlagValuesLastPositionMode.LASTPOSITION:
                    {
                        // Dictionary order is not guaranteed, so "last" means the last one
                        // enumerated.
                        return LadungstraegerStack.Values.LastOrDefault();
                    }

            }

            return null;

        }

        /// <summary>
        /// Um Problem bei Synchronisation zu lösen ("keine Sollbelege vorhanden"):
        /// die bereits geladene verarbeitete Menge der Sollpositionen wird um die Mengen der erfassten Positionen erhöht.
        /// </summary>
        public void UpdateSollbelegMengeVerarbeitetLoaded()
        {
            if (SollBeleg == null) return;
            var solls = this.SollBeleg.PositionenFlattern();
            foreach (var p in MdeBeleg.PositionenFlattern())
            {
                // Matching goes through the stored target ID, but the quantity kind is read from
                // p.SollBelegPosition, which must not be null when a match is found.
                var ss = SollBeleg.PositionenFlattern().FirstOrDefault(a => a.MdeBelPosID == p.SollbelegBelPosId);
                if (ss == null) continue;
                ss.MengeVerarbeitetLoaded = ss.MengeVerarbeitetLoaded ?? 0.0M;
                ss.MengeVerarbeitetLoaded = ss.MengeVerarbeitetLoaded + ss.MengenCalculator.GetMenge(p.MengeBasis ?? 0.0M, p.SollBelegPosition.MengeArt.GetValueOrDefault(), false);
            }
        }

        public async Task SyncSollBelegPositionsStatus(MdeBeleg sollBeleg, SuggestPositionBehavior suggestPositionBehavior = null)
        {
            if (sollBeleg == null) return;
            IEnumerable<MdeBelegPosition> sollPosns;
            if (MdeBelegart.SollbelegSperrModus == (short)SollBelegSperrMode.ModePosition && !sollBeleg.IsVirtuell)
            {
                sollPosns = await _sollBelegService.GetSollBelegPositionsStatus(sollBeleg);
            }
            else
            {
                sollPosns = sollBeleg.PositionenFlattern();
            }

            if (sollPosns == null)
                return;

            var resPositions = await GetNextSollPositions(suggestPositionBehavior);
            sollBeleg.SollPositionenRouteSuggestion = resPositions;

            foreach (var sollPos in sollPosns)
            {
                var pos = sollBeleg.PositionenFlattern().FirstOrDefault(a => a.MdeBelPosID == sollPos.MdeBelPosID);
                if (pos == null) continue;
                var lp = resPositions?.FirstOrDefault(a => a.MdeBelPosID == pos.MdeBelPosID);
                if (lp != null)
                {
                    pos.SollPositionRouteIndex = resPositions.IndexOf(lp);

                    var lagerBezeichnung = lp.Kurzbezeichnung;
                    if (string.IsNullOrWhiteSpace(lagerBezeichnung))
                    {
                        var l = await new LagerplatzDataProvider(_navigation).Get(lp.LagerplatzID.GetValueOrDefault());
                        lagerBezeichnung = l?.Kurzbezeichnung;
                    }

                    if (MdeBelegart.Bestandswirkung != 0)
                        pos.KurzbezeichnungLagerplatz = lagerBezeichnung;
                    else
                        pos.KurzbezeichnungHerkunftsLPKennung = lagerBezeichnung;
                }
                // Positions this user is working on keep their local state, so the quantities
                // captured here are not overwritten by the server.
                if (sollPos.InBearbeitung == _settingsService.MdeUser.UserName
                    && (string.IsNullOrWhiteSpace(sollPos.BearbeitetVon) || sollPos.BearbeitetVon == _settingsService.MdeUser.UserName))
                {
                    continue;
                }

                pos.InBearbeitung = sollPos.InBearbeitung;
                pos.SperrStatus = sollPos.SperrStatus;

                pos.BearbeitetVon = sollPos.BearbeitetVon;
                // A position held by a user counts as locked by that user.
                if (!string.IsNullOrWhiteSpace(pos.BearbeitetVon))
                {
                    pos.InBearbeitung = pos.BearbeitetVon;
                    pos.SperrStatus = 1;
                }
                // The server's processed quantity is converted through the base unit into this
                // position's quantity kind, and amounts scanned but not yet saved are added.
                pos.MengeVerarbeitet = pos.MengenCalculator.GetMenge(sollPos.MengenCalculator.GetMengeBasis(sollPos.MengeVerarbeitet.GetValueOrDefault(), sollPos.MengeArt.GetValueOrDefault(), false), pos.MengeArt.GetValueOrDefault(), false);
                pos.MengeVerarbeitet += pos.MengenCalculator.GetMenge(sollPos.GescanntePositionen.Sum(a => a.MengeBasis), pos.MengeArt.GetValueOrDefault(), false);
            }
        }

        private async Task<IEnumerable<NextSollPositionItem>> GetNextSollPositions(SuggestPositionBehavior suggestPositionBehavior)
        {
            if (SollBeleg?.IsVirtuell == true)
                return null;

            // Suggestions need property 10027 and an online connection; null means there is no
            // server route.
            if (MdeBelegart.GetProperty<short>(10027) == 0 || !_settingsService.Online)
                return null;

            if (suggestPositionBehavior == null)
                suggestPositionBehavior = new SuggestPositionBehavior();

            var request = new NextSollPositionRequestItem
            {
                Mandant = MdeBeleg.Mandant,
                MachineID = MdeBeleg.MachineID,
                MdeBelID = MdeBeleg.MdeBelID,
                Artikelnummer = suggestPositionBehavior.Artikelnummer,
                AuspraegungID = suggestPositionBehavior.AuspraegungId,
                SollBelegMachineId = SollBeleg?.MachineID,
                SollBelegMdeBelId = SollBeleg == null ? 0 : SollBeleg.MdeBelID,
                MdeKennzeichen = SollBeleg?.MdeBelegkennzeichen,
                MdeErfasser = _settingsService.MdeUser.UserName,
                LagerPlatzId = suggestPositionBehavior.LagerplatzIdStartPoint,
                MultiPosVorschlag = suggestPositionBehavior.MultiPosVorschlag
            };

            return await _sollBelegService.GetNextSollPosition(request);
        }

        private async Task<MdeBelegPosition> SetSollBelegPosition(MdeBelegPosition belPos, MdeBelegPosition sollPos)
        {
            if (sollPos == null) return belPos;

            // The new position is a clone of the target position; only the reference fields are
            // kept. The quantity and sub-positions are cleared, and the target position is locked.
            belPos = sollPos.Clone(true);
            belPos.Parent = MdeBeleg;
            belPos.SollBelegPosition = sollPos;
            belPos.SollbelegBelPosId = sollPos.MdeBelPosID;
            belPos.MdeErfassungBeginn = DateTime.Now.StripMilliseconds();

            // At least one reference is kept because UpdateSollbelegReferences reads
            // Referenzen[0].
            if (belPos.Referenzen.Count == 0)
                belPos.Referenzen.Add(new MdeBelegPositionReferenz() { Parent = belPos });

            belPos.ResetMenge();
            belPos.SubPositionen.Clear();

            await LockSollBelegPosition(sollPos);
            return belPos;
        }
    }
}
