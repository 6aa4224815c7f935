/*
 * Shows a document's header details as a tabbed page, with a delivery and reference info tab, a
 * memo tab and a user-defined fields tab, and hands the edited memo and user fields back to the
 * caller. The constructor reads the builder's current document, picks and orders the tabs from the
 * document type's configuration, and wires up the submit command. After construction the caller
 * runs InitUserFieldsMdeBeleg to build the user field controls and awaits ClosedTask. Submitting
 * validates the user fields through the builder's event service, pops the page and then completes
 * ClosedTask with the result.
 */
using belnetor.Extensions.Data;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using MvvmHelpers.Commands;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class BelegKopfInfoPage : TabbedPage
    {
        #region class variables
        /// <summary>
        /// Completed only by a successful submit, so a caller awaiting ClosedTask waits until the
        /// user confirms; being internal, code in the same assembly can complete it as well.
        /// </summary>
        internal TaskCompletionSource<BelegKopfInfoPageResult> _taskCompletionSource = new TaskCompletionSource<BelegKopfInfoPageResult>();
        private string _title1 = null;
        private string _title2 = null;
        private MdeBeleg _mdeBeleg = null;
        /// <summary>
        /// Holds the object returned by Clone() on the document's user fields; this same object
        /// goes to UserFieldsHelper and is returned in the result.
        /// </summary>
        private UserDefinedFieldsCollection _userfields = null;
        private MdeBeleg _mdeSollbeleg = null;
        private string _memo = null;
        private bool _lieferadresseVisible= false;
        private bool _editMemo = false;
        private ICommand _submitCommand = null;
        /// <summary>
        /// Set while a submit runs; it is cleared only when validation fails, so after a successful
        /// submit further taps do nothing.
        /// </summary>
        private bool _submitting = false;
        #endregion

        #region public Properties
        public string TitleCaption { get; set; }
        public string Subtitle { get; set; }
        public MdeBelegBuilderBase MdeBuilder { get; }
        public Task<BelegKopfInfoPageResult> ClosedTask => _taskCompletionSource?.Task;
        public LayoutOptions MdeUserHandMode
        {
            get
            {
                // MdeUser may be null, and then handmodus is null too.
                var handmodus = MdeBuilder._settingsService.MdeUser?.Handmodus;
                // Handmodus 0 aligns the controls with EndAndExpand; any other value, or no user,
                // gives StartAndExpand.
                return ((int?)handmodus == 0) ? LayoutOptions.EndAndExpand : LayoutOptions.StartAndExpand;
            }
        }
        /// <summary>
        /// The getter always returns 1; the setter only raises the notification.
        /// </summary>
        public decimal Progress { get => 1; set { OnPropertyChanged(nameof(Progress)); } }
        public string Title1 { get => _title1; set { _title1 = value; OnPropertyChanged(nameof(Title1)); } }
        public string Title2 { get => _title2; set { _title2 = value; OnPropertyChanged(nameof(Title2)); } }
        public MdeBeleg MdeBeleg
        {
            get => _mdeBeleg;
            set
            {
                _mdeBeleg = value;
                OnPropertyChanged(nameof(MdeBeleg));
                // The derived texts depend on MdeBeleg, so their bindings are refreshed here as
                // well.
                OnPropertyChanged(nameof(Referenznummer));
                OnPropertyChanged(nameof(Liefertermin));
                OnPropertyChanged(nameof(Lieferadresse));
                // Raised after Lieferadresse, because reading Lieferadresse is what recomputes the
                // visibility flag.
                OnPropertyChanged(nameof(LieferadresseVisible));
            }
        }
        public MdeBeleg Sollbeleg
        {
            get => _mdeSollbeleg;
            set
            {
                _mdeSollbeleg = value;
                OnPropertyChanged(nameof(Sollbeleg));
                // Referenznummer can come from the target document's positions, so it is refreshed
                // when Sollbeleg changes.
                OnPropertyChanged(nameof(Referenznummer));
                OnPropertyChanged(nameof(Liefertermin));
                OnPropertyChanged(nameof(Lieferadresse));
                OnPropertyChanged(nameof(LieferadresseVisible));
            }
        }
        /// <summary>
        /// Memotext des Vertriebsbelegs
        /// </summary>
        public string Memo
        {
            get => _memo;
            set
            {
                _memo = value;
                OnPropertyChanged(nameof(Memo));
            }
        }
        public string Liefertermin
        {
            get
            {
                // Falls back to today's date when there is no document or no delivery date, so the
                // field is never empty; both cases use the dd.MM.yyyy format.
                return MdeBeleg?.Liefertermin == null ? DateTime.Now.Date.ToString("dd.MM.yyyy") : ((DateTime)(MdeBeleg.Liefertermin)).ToString("dd.MM.yyyy");
            }
            set
            {
                // Only raises the notification; the value is always derived from MdeBeleg.
                OnPropertyChanged(nameof(Liefertermin));
            }
        }
        public bool LieferadresseVisible { get => _lieferadresseVisible; set { _lieferadresseVisible = value; OnPropertyChanged(nameof(LieferadresseVisible)); } }
        public string Lieferadresse
        {
            get
            {
                // Reading the address also updates the visibility flag, which stays false when
                // there is no document.
                _lieferadresseVisible = false;
                if (MdeBeleg == null)
                    return null;
                else
                {
                    // PLZ and Ort share one line, so a missing postal code leaves a leading space,
                    // which the whitespace filter below does not remove.
                    var list = new List<string> { MdeBeleg.A1Anrede, MdeBeleg.A1Name1, MdeBeleg.A1Name2, MdeBeleg.A1Zusatz, MdeBeleg.A1Strasse, MdeBeleg.A1PLZ + " " + MdeBeleg.A1Ort };
                    if (!list.Any())
                        list.Add(AppResources.CaptionLieferadresseNoAdresse);
                    // Blank lines are dropped and repeated lines are kept once, e.g. Name1 and
                    // Name2 both "Meier" give a single "Meier" line.
                    var result = string.Join(Environment.NewLine, list.Where(a => !string.IsNullOrWhiteSpace(a)).Distinct());
                    // Only an address with at least one non-blank line makes the address block
                    // visible.
                    _lieferadresseVisible = !string.IsNullOrWhiteSpace(result);
                    return result;
                }
            }
            set
            {
                OnPropertyChanged(nameof(Lieferadresse));
            }
        }
        public string Referenznummer
        {
            get
            {
                if (MdeBeleg == null && Sollbeleg == null)
                    return null;
                else
                {
                    List<string> referenzList = new List<string>();
                    // When there is no current document or it links to no reference document
                    // (ReferenzBelID -1), the references of all positions of the target document
                    // are collected instead.
                    if ((MdeBeleg == null || MdeBeleg.ReferenzBelID == -1) && Sollbeleg != null)
                    {
                        foreach (var pos in Sollbeleg.Positionen.SelectMany(a => a.Referenzen))
                        {
                            // Each entry reads "receiver: number"; for example receiver "A" and
                            // number "123" give "A: 123", and the same pair from several positions
                            // is listed once.
                            var itemText = string.Join(": ", pos.ReferenzA0Empfaenger, pos.Referenznummer);
                            if (!referenzList.Contains(itemText))
                                referenzList.Add(itemText);
                        }
                    }
                    else
                        referenzList = new List<string> { MdeBeleg.Referenznummer };
                    return string.Join(Environment.NewLine, referenzList.Where(a => !string.IsNullOrWhiteSpace(a)).Distinct());
                }
            }
            set
            {
                OnPropertyChanged(nameof(Referenznummer));
            }
        }
        public bool EditMemo { get => _editMemo; set { _editMemo = value; OnPropertyChanged(nameof(EditMemo)); } }
        public ICommand SubmitCommand { get => _submitCommand; set { _submitCommand = value; OnPropertyChanged(nameof(SubmitCommand)); } }
        public IEnumerable<MdeBelegartenUserFieldsItem> UserFields2Show { get; private set; } = null;
        /// <summary>
        /// True until InitUserFieldsMdeBeleg has run, and also when it finds no fields to show.
        /// </summary>
        public bool NoUserFields => UserFields2Show == null || !UserFields2Show.Any();
        public decimal ProgressUserFields { get => 1; set { OnPropertyChanged(nameof(ProgressUserFields)); } }
        #endregion

        #region Constructor
        public BelegKopfInfoPage(MdeBelegBuilderBase mdeBuilder, string titleCaption, string subTitle)
        {
            TitleCaption = titleCaption;
            Subtitle = subTitle;
            MdeBuilder = mdeBuilder;
            // The memo starts from the document's text; edits go only into the result, not back
            // into the document.
            _memo = MdeBuilder.MdeBeleg.Memo;
            _userfields = MdeBuilder.MdeBeleg.UserDefinedFields.Clone();
            // InitializeComponent must run before ConfigureBelegInfoPages, because the tab pages
            // that the method adds are created by the XAML.
            InitializeComponent();
            ConfigureBelegInfoPages(mdeBuilder);
            SubmitCommand = new AsyncCommand(async () =>
            {
                if (_submitting)
                    return;
                _submitting = true;
                // userdefinierte Felder vorhanden? dann Event ausführen
                if (_userfields != null && _userfields.Any())
                {
                    // Validation only runs when user fields exist; with none the page closes at
                    // once.
                    var request = MdeBuilder._belegartenEventsService.GetRequest(BelegartenSubmitEvents.SubmitUserFields, MdeBuilder, null);
                    request.UserDefinedFields = _userfields.Clone();
                    // The user field class name is appended to the event name, so validation is
                    // aimed at that class.
                    request.EventName = $"{request.EventName}.{MdeBuilder.MdeBeleg.UserDefinedFieldsClassName}";

                    bool result = await MdeBuilder.ValidateEvent(request);
                    // If validation fails, the page stays open and the guard is cleared so the
                    // user can submit again.
                    if (!result)
                    {
                        _submitting = false;
                        return;
                    }
                }

                // The page is popped before the result is set, so code awaiting ClosedTask resumes
                // after navigation has finished; a submit that is already running or has
                // completed ignores further runs.
                await Navigation.PopAsync();
                _taskCompletionSource.TrySetResult(new BelegKopfInfoPageResult
                {
                    Memo = Memo,
                    UserFields = _userfields
                });
            });
        }
        #endregion

        #region public methods

        /// <summary>
        /// UF-Felder konfigurieren
        /// </summary>
        public async Task InitUserFieldsMdeBeleg()
        {
            // UserFieldsHelper builds its controls into UserFieldsStack and edits _userfields, the
            // same object the submit validates and returns.
            var ufHelper = new UserFieldsHelper(Navigation, MdeBuilder, null, MdeBuilder.MdeBeleg.UserDefinedFieldsClassName
                , _userfields, UserFieldsStack);
            // Only fields meant for the header display mode are set up.
            await ufHelper.InitUserFields(Data.UserFieldAnzeigeModus.BelegKopf);
            UserFields2Show = ufHelper.UserFields2Show;
            // UserFields2Show is not a notifying property, so only NoUserFields is announced to
            // the bindings.
            OnPropertyChanged(nameof(NoUserFields));
        }
        #endregion

        /// <summary>
        /// TabPages konfigurieren
        /// </summary>
        private void ConfigureBelegInfoPages(MdeBelegBuilderBase mdeBuilder)
        {
            // TabbedPage sind immer Children-Items von Basis-Page?!?
            for (int i = Children.Count - 1; i >= 0; i--)
                Children.RemoveAt(i);

            // With no configuration all three tabs appear in the order info, memo, user fields;
            // the third name is a literal because the field holding that tab is named
            // tabUserFields.
            var infoString = !string.IsNullOrWhiteSpace(mdeBuilder.MdeBelegart.BelegInfoDetailAnzeige) ? mdeBuilder.MdeBelegart.BelegInfoDetailAnzeige : $"{nameof(tabBelegInfo)};{nameof(tabMemo)};tabUserFieldsBeleg";
            // Lower-casing makes the match case-insensitive, and the order of names sets the order
            // of the tabs.
            var infoPages = infoString.ToLower().Split(';');
            foreach (var tabPageName in infoPages)
            {
                // Empty entries, such as from "tabMemo;;tabBelegInfo" or a trailing semicolon, are
                // skipped.
                if (string.IsNullOrWhiteSpace(tabPageName))
                {
                    continue;
                }
                // Names that match none of the three cases add no tab, so leaving a name out hides
                // that tab.
                switch (tabPageName)
                {
                    case "tabmemo":
                        Children.Add(tabMemo);
                        break;
                    case "tabbeleginfo":
                        Children.Add(tabBelegInfo);
                        break;
                    case "tabuserfieldsbeleg":
                        Children.Add(tabUserFields);
                        break;
                }
            }
        }
    }
}
