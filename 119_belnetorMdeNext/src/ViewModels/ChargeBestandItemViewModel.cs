/*
 * Backs one batch row of a batch stock list and the quantity entry page opened from it, sharing
 * state with the parent ChargeBestandViewModel (RestMenge, ResultRef, reservations and the list of
 * shown rows). SwithViewCommand either books quantities through the colli capture flow or fills
 * MengeShown with a default and pushes ChargePage. SetMengeCommand then parses, validates and
 * checks that text against stock and reservations, copies the result into Charge and pops the
 * page. ClearMengeCommand removes both the entered and the committed quantity. Only the
 * four-argument constructor creates the commands and sets Parent, so rows built with the empty
 * constructor have neither.
 */
using belnetor.Extensions.Data;
using belnetor.Extensions.Data.FromSage;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Data.Item;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Views;
using MvvmHelpers.Commands;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    public class ChargeBestandItemViewModel : MdeBaseViewModel
    {
        #region Membervariables

        private ICommand _closeCommand;
        private ICommand _setMengeCommand;
        private ICommand _swithViewCommand;
        private ICommand _clearMengeCommand;

        /// <summary>
        /// The batch record. Its Menge is the committed quantity, while _menge is the value the
        /// page works with until SetMengeCommand copies it over.
        /// </summary>
        private ChargeBestandItem _charge;
        private decimal? _menge;
        private DateTime? _verfallsdatum;
        /// <summary>
        /// Text the user edits. It is parsed only in SetMengeCommand and Cancel, so it can differ
        /// from Menge.
        /// </summary>
        private string _mengeShown;
        private bool _showListItem;
        private bool _showDetailItem;
        private List<MdeBelegPositionReferenzColli> _collies;

        #endregion

        #region Propertys

        public ICommand CloseCommand
        {
            get
            {
                return _closeCommand;
            }
            set
            {
                _closeCommand = value;
                OnPropertyChanged("CloseCommand");
            }
        }

        public MdeBelegBuilderBase MdeBuilder { get; private set; }

        public ICommand SetMengeCommand
        {
            get
            {
                return _setMengeCommand;
            }
            set
            {
                _setMengeCommand = value;
                OnPropertyChanged("SetMengeCommand");
            }
        }

        public ICommand SwithViewCommand
        {
            get
            {
                return _swithViewCommand;
            }
            set
            {
                _swithViewCommand = value;
                OnPropertyChanged("SwithViewCommand");
            }
        }

        public ICommand ClearMengeCommand
        {
            get
            {
                return _clearMengeCommand;
            }
            set
            {
                _clearMengeCommand = value;
                OnPropertyChanged("ClearMengeCommand");
            }
        }

        /// <summary>
        /// Derived only from Menge, so a null or zero quantity hides the clear action. The setter
        /// ignores its value and only raises the notification.
        /// </summary>
        public bool ClearMengeVisible
        {
            get
            {
                return Menge.GetValueOrDefault() > 0;
            }
            set
            {
                OnPropertyChanged("ClearMengeVisible");
            }
        }

        public ChargeBestandItem Charge
        {
            get
            {
                return _charge;
            }
            set
            {
                _charge = value;
                OnPropertyChanged("Charge");
            }
        }

        /// <summary>
        /// Editing is allowed only for a batch marked NewItem and only while DatabaseState.HasRvb
        /// is true. A null Charge counts as not new, so it is read-only.
        /// </summary>
        public bool IsReadonly
        {
            get
            {
                return !(Charge?.NewItem ?? false) || DatabaseState.HasRvb == false;
            }
        }

        /// <summary>
        /// Converts Charge.Bestand with the parent's MengenCalculator and formats it with the
        /// article's base decimals and no group separator, so the text parses back cleanly. For
        /// example, 1234.5 with 2 decimals gives "1234.50" in a culture using a dot. With no Parent
        /// it returns null.
        /// </summary>
        public string BestandFormatted
        {
            get
            {
                CultureInfo ci = (CultureInfo)CultureInfo.CurrentCulture.Clone();
                ci.NumberFormat.NumberGroupSeparator = "";
                return Parent?.MengenCalculator.GetMengeBasis(Charge.Bestand, ArtikelMengenart.None).ToString(string.Format("N{0}", Parent.ArtikelItem.DezimalstellenBasis), ci) ?? null;
            }
        }

        public decimal? Menge
        {
            get
            {
                return _menge;
            }
            // ClearMengeVisible depends on Menge, so its binding is refreshed here too.
            set
            {
                _menge = value;
                OnPropertyChanged("Menge");
                OnPropertyChanged("ClearMengeVisible");
            }
        }

        public DateTime? Verfallsdatum
        {
            get
            {
                return _verfallsdatum;
            }
            set
            {
                _verfallsdatum = value;
                OnPropertyChanged("Verfallsdatum");
            }
        }

        public string MengeShown
        {
            get
            {
                return _mengeShown;
            }
            // RestMenge and RestColor are re-raised so that bound remainder displays refresh on
            // each text change.
            set
            {
                _mengeShown = value;
                OnPropertyChanged("MengeShown");
                OnPropertyChanged("RestMenge");
                OnPropertyChanged("RestColor");
            }
        }

        public bool ShowListItem
        {
            get
            {
                return _showListItem;
            }
            set
            {
                _showListItem = value;
                OnPropertyChanged("ShowListItem");
            }
        }

        public bool ShowDetailItem
        {
            get
            {
                return _showDetailItem;
            }
            set
            {
                _showDetailItem = value;
                OnPropertyChanged("ShowDetailItem");
            }
        }

        /// <summary>
        /// Read through from the parent, or 0 without one. The setter only raises the notification.
        /// </summary>
        public decimal RestMenge
        {
            get
            {
                return Parent?.RestMenge ?? 0;
            }
            set
            {
                OnPropertyChanged("RestMenge");
            }
        }

        /// <summary>
        /// A zero remainder maps to Success, a negative one to Error and a positive one to
        /// SuccessLight. All three keys must exist in the application resources.
        /// </summary>
        public Color RestColor
        {
            get
            {
                if (RestMenge == 0) return (Color)Application.Current.Resources["Success"];
                else if (RestMenge < 0) return (Color)Application.Current.Resources["Error"];
                else return (Color)Application.Current.Resources["SuccessLight"];
            }
            set
            {
                OnPropertyChanged("RestColor");
            }
        }

        /// <summary>
        /// Without HasRvb every batch gets Highlight8 whatever its status. A missing status is
        /// treated like Offen. Statuses are compared as ints, and a value matching none of the four
        /// gets Transparent.
        /// </summary>
        public Color FreigabeColor
        {
            get
            {
                if (DatabaseState.HasRvb == false) return (Color)Application.Current.Resources["Highlight8"];

                if (!Charge.Freigabestatus.HasValue || (int)Charge.Freigabestatus.GetValueOrDefault() == (int)ChargenFreigabestatus.Offen) return (Color)Application.Current.Resources["Highlight3"];
                if ((int)Charge.Freigabestatus.GetValueOrDefault() == (int)ChargenFreigabestatus.Warnung) return (Color)Application.Current.Resources["Highlight2"];
                if ((int)Charge.Freigabestatus.GetValueOrDefault() == (int)ChargenFreigabestatus.Gesperrt) return (Color)Application.Current.Resources["Highlight8"];
                if ((int)Charge.Freigabestatus.GetValueOrDefault() == (int)ChargenFreigabestatus.Freigegeben) return (Color)Application.Current.Resources["Highlight4"];

                return Color.Transparent;
            }
        }

        /// <summary>
        /// Created on first read, so the getter returns an empty list even after null was assigned
        /// through the setter.
        /// </summary>
        public List<MdeBelegPositionReferenzColli> Collies
        {
            get
            {
                if (_collies == null) _collies = new List<MdeBelegPositionReferenzColli>();

                return _collies;
            }
            set
            {
                _collies = value;
            }
        }

        public ChargeBestandViewModel Parent { get; set; }
        /// <summary>
        /// Handed to ChargenAnalysenHelper in SetMengeCommand and replaced by its result, which
        /// leaves null if the helper returns null.
        /// </summary>
        public List<MdeBelegPositionReferenzChAnalyse> Analysen { get; set; } = new List<MdeBelegPositionReferenzChAnalyse>();
        #endregion

        #region constructor

        public ChargeBestandItemViewModel() { }

        /// <summary>
        /// mdePos is captured by all three command lambdas, so each command works on the position
        /// given here.
        /// </summary>
        public ChargeBestandItemViewModel(
            ChargeBestandViewModel parent,
            MdeBelegBuilderBase mdeBuider,
            MdeBelegPosition mdePos,
            INavigation navigation)
        {
            Navigation = navigation;

            Parent = parent;
            CloseCommand = new Command(ResetMenge);
            MdeBuilder = mdeBuider;
            // A return inside the try leaves the whole command, so Charge stays unchanged and the
            // page stays open. Only the exception handlers fall through to the commit steps after
            // the catch blocks.
            SetMengeCommand = new AsyncCommand(async () =>
            {
                MdeBelegartenEventRequest eventRequest = null;

                try
                {
                    if (string.IsNullOrWhiteSpace(MengeShown)) return;

                    // Two validator passes, first against the article and then against the
                    // position. Either one returning false stops the command.
                    var validateCharge = await MdeBuilder.Validator.Validate(new Tuple<ArtikelItem, ChargeBestandItem>(mdePos.ArtikelItem, Charge));
                    if (!validateCharge) return;

                    var validate = await MdeBuilder.Validator.Validate(new Tuple<MdeBelegPosition, ChargeBestandItem>(mdePos, Charge));
                    if (!validate) return;

                    // The event handler may supply IstMenge, which then replaces the typed text
                    // before further processing.
                    eventRequest = await MdeBuilder.ProcessUserInputEvent(BelegartenUserInputEvents.UserInputChargeMenge, MengeShown, mdePos);

                    if (eventRequest != null && eventRequest.IstMenge != null)
                    {
                        MengeShown = eventRequest.IstMenge.ToString();
                    }

                    // The text is replaced by the result of GetWaageInput, and a blank result ends
                    // the command. That method's WaageCommandParserException is caught below.
                    MengeShown = await GetWaageInput(MengeShown);

                    if (string.IsNullOrWhiteSpace(MengeShown)) return;

                    MengeShown = await FormatMengeCurrentCulture(MengeShown);

                    decimal menge;
                    // Text that fails to parse in the current culture ends the command without any
                    // message.
                    if (!decimal.TryParse(MengeShown, NumberStyles.Number, CultureInfo.CurrentCulture, out menge)) return;

                    // A binding batch duty on a booking whose CurrentBestandsWirkung is not
                    // positive may not exceed the batch stock. For example, Bestand 10 with an
                    // entry of 12 shows the error.
                    if (mdePos.Chargenpflicht == (int)BelegartenChargenpflicht.Verbindlich && MdeBuilder.CurrentBestandsWirkung <= 0 && menge > Charge.Bestand)
                    {
                        ShowError(AppResources.ErrorMengeGreaterThanChargenBestand);
                        return;
                    }

                    if (mdePos.Chargenpflicht == (int)BelegartenChargenpflicht.Verbindlich && MdeBuilder.CurrentBestandsWirkung <= 0)
                    {
                        // Reservations match the batch case-insensitively. The reserved total sums
                        // over all matches, while the stock is taken from the first match only,
                        // and no match leaves bestand null so the check is skipped.
                        var resevierungsMenge = Parent.ReservierungHepler.Reservierungen.Where(a => a.Charge.ToLower() == Charge.Charge.ToLower()).Sum(a => a.MengeBasis);
                        var bestand = Parent.ReservierungHepler.Reservierungen.Find(a => a.Charge.ToLower() == Charge.Charge.ToLower())?.BestandBasis;

                        // For example, with stock 10 and 4 reserved, 6 is free. An entry of 8 asks
                        // for confirmation only in UserSelection mode with reservations present;
                        // otherwise, and always for 11 or more, it is rejected.
                        if (bestand.HasValue && menge > bestand.Value - resevierungsMenge)
                        {
                            if (Parent.ReservierungHepler.Mode == ReservierungenModes.UserSelection && resevierungsMenge > 0 && menge < bestand.Value)
                            {
                                if (!await new DialogService().ShowConfirmationDialogAsync(string.Format(AppResources.ErrorMengeGreaterThanBestandReservierung, bestand.Value - resevierungsMenge) + "\n" + AppResources.ConfirmationContinue)) return;
                            }
                            else
                            {
                                ShowError(string.Format(AppResources.ErrorMengeGreaterThanBestandReservierung, bestand.Value - resevierungsMenge));
                                return;
                            }
                        }
                    }

                    Menge = menge;

                    CultureInfo ci = (CultureInfo)CultureInfo.CurrentCulture.Clone();
                    ci.NumberFormat.NumberGroupSeparator = "";
                    // Rewritten with the article's base decimals and no grouping, e.g. 3 with 2
                    // decimals becomes "3.00" in a culture using a dot.
                    MengeShown = menge.ToString(string.Format("N{0}", Parent.ArtikelItem.DezimalstellenBasis), ci);

                    // Validated through Menge.ToString(), which formats with the current culture.
                    if (await MdeBuilder.ValidateEvent(BelegartenSubmitEvents.SubmitCharge, Menge.ToString(), mdePos) == false) return;

                    // The current Analysen go with the request, so earlier answers for this batch
                    // are available to the helper.
                    IEnumerable<MdeBelegPositionReferenzChAnalyse> analysenItems = await new ChargenAnalysenHelper().RequestChargenAnalysen(Navigation, MdeBuilder, mdePos, new MdeBelegPositionReferenzCh { Charge = Charge.Charge, Analysen = Analysen });

                    Analysen = analysenItems?.ToList();
                }
                catch (WaageCommandParserException ex)
                {
                    ShowError(ex.Message);
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }

                // The expiry date is copied only for new batches and only when it differs.
                Charge.Menge = Menge;

                if (Charge.NewItem && Charge.Verfallsdatum != Verfallsdatum) Charge.Verfallsdatum = Verfallsdatum;

                 // The parent's remainder and colours are reset after every commit, whatever the
                 // quantity.
                 Parent.RestMenge = 0;
                 Parent.RestColor = Color.Transparent;
                 Parent.SubmitColor = Color.Transparent;

                await Navigation.PopAsync();

            });

            // Clears the typed, the working and the committed quantity, and drops this batch's
            // collies from the parent's result, matching case-insensitively.
            ClearMengeCommand = new AsyncCommand(async () =>
            {
                try
                {
                    MengeShown = null;
                    Menge = null;
                    Charge.Menge = null;
                    Parent.ResultRef.Collies.RemoveAll(a => a.Charge.ToLower() == Charge.Charge.ToLower());

                    OnPropertyChanged("ClearMengeVisible");

                    Parent.RestMenge = 0;

                    await Navigation.PopAsync();
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            });

            SwithViewCommand = new AsyncCommand(async () =>
            {
                try
                {
                    // The submit event is checked with the batch number rather than a quantity,
                    // before anything is shown.
                    var validate = await MdeBuilder.ValidateEvent(BelegartenSubmitEvents.SubmitCharge, Charge.Charge, mdePos);

                    if (!validate) return;

                    CultureInfo ci = (CultureInfo)CultureInfo.CurrentCulture.Clone();
                    ci.NumberFormat.NumberGroupSeparator = "";

                    // In colli capture, every batch from the target list and the stock list is
                    // offered to ColliHelper. A returned beleg replaces this batch's entries in
                    // ResultRef.Chargen and ResultRef.Collies.
                    if (ColliHelper.IsColliErfassung(MdeBuilder, mdePos))
                    {
                        var chargen = new List<ChargeBestandItem>();
                        chargen.AddRange(Parent.ChargeBestandsSoll.Select(a => a.Charge));
                        chargen.AddRange(Parent.ChargeBestands.Select(a => a.Charge));

                        var colliHelper = new ColliHelper(Navigation, MdeBuilder, mdePos, Parent.ResultRef, chargen);

                        var beleg = await colliHelper.RequestColliesWithChargeSerienNr(Parent.UserInput, Charge.Charge);

                        if (beleg != null)
                        {
                            Parent.UserInput = null;

                            Parent.ResultRef.Chargen.RemoveAll(a => a.Charge.ToLower() == Charge.Charge.ToLower());
                            Parent.ResultRef.Collies.RemoveAll(a => a.Charge.ToLower() == Charge.Charge.ToLower());

                            Parent.ResultRef.Collies.AddRange(beleg.Collies.Where(a => a.Charge.ToLower() == Charge.Charge.ToLower()));

                            var charge = beleg.Chargen.Find(a => a.Charge.ToLower() == Charge.Charge.ToLower());

                            var menge = charge?.Menge;

                            if (charge != null) Parent.ResultRef.Chargen.Add(charge);

                            Charge.Menge = menge;
                            Menge = menge;
                            // If no matching batch came back, menge is null and the text becomes
                            // empty.
                            MengeShown = menge.ToString();

                            Parent.TrotzRestMengeSubmitAllowed = true;
                            // RestMenge is set to 1 and TrotzRestMengeSubmitAllowed is set on the
                            // parent, and the command returns without opening ChargePage.
                            Parent.RestMenge = 1;

                            return;
                        }
                    }

                    Title = AppResources.CaptionChargeErfassen;
                    // Joins only the non-blank article number and description, so a missing
                    // description leaves just the number without a separator.
                    Subtitle = string.Join(AppResources.TrennzeichenPunkt, new List<string> { mdePos.Artikelnummer, mdePos.Bezeichnung1 }.Where(a => !string.IsNullOrWhiteSpace(a)).ToArray());

                    // Prefilled only when nothing is committed. For example, RestMenge 15, Bestand
                    // 10 and a non-positive Bestandswirkung give BestandFormatted ("10.00" with 2
                    // decimals); otherwise RestMenge is used. Here the belegart's Bestandswirkung
                    // decides, not CurrentBestandsWirkung.
                    if (Charge.Menge.GetValueOrDefault() == 0) MengeShown = (RestMenge > Charge.Bestand && !(MdeBuilder.MdeBelegart.Bestandswirkung > 0)) ? BestandFormatted : RestMenge.ToString(string.Format("N{0}", Parent.ArtikelItem.DezimalstellenBasis), ci);

                    await Navigation.PushAsync(new ChargePage(this));
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            });
        }
        #endregion

        /// <summary>
        /// Drops the uncommitted working value by reloading it from Charge.Menge, then collapses or
        /// expands the row. The argument is ignored.
        /// </summary>
        private void ResetMenge(object obj)
        {
            Menge = Charge.Menge;

            SwitchView();
        }

        /// <summary>
        /// Opening this row first flips every other shown row currently in detail mode, so at most
        /// one stays open. The two flags are each flipped, so they stay opposite only if they
        /// started opposite.
        /// </summary>
        public void SwitchView()
        {
            if (!ShowDetailItem)
            {
                foreach (var item in Parent.ChargeBestandsShow.Where(c => c.ShowDetailItem))
                {
                    item.ShowDetailItem = !item.ShowDetailItem;
                    item.ShowListItem = !item.ShowListItem;
                }
            }

            ShowDetailItem = !ShowDetailItem;
            ShowListItem = !ShowListItem;
        }

        /// <summary>
        /// Text that fails to parse counts as 0, as does a null Menge, so empty text with no
        /// quantity needs no dialog. On a mismatch the user confirms, and on yes the text is
        /// restored from Menge (null if Menge is null). Returns true when nothing changed,
        /// otherwise the user's choice.
        /// </summary>
        public virtual async Task<bool> Cancel()
        {
            var res = true;

            decimal preMenge;
            decimal.TryParse(MengeShown, NumberStyles.Number, CultureInfo.CurrentCulture, out preMenge);
            if (preMenge != Menge.GetValueOrDefault())
            {
                res = await new DialogService().ShowConfirmationDialogAsync(AppResources.CaptionChangesNotSaved + "\n" + AppResources.ConfirmationContinue);

                CultureInfo ci = (CultureInfo)CultureInfo.CurrentCulture.Clone();
                ci.NumberFormat.NumberGroupSeparator = "";

                if (res == true) MengeShown = Menge?.ToString(string.Format("N{0}", Parent.ArtikelItem.DezimalstellenBasis), ci);
            }

            return res;
        }
    }
}
