/*
 * Collects the data that closes a picking or put-away position: a shipping unit number, optionally
 * a load carrier with its count, and a configurable set of weight, dimension and layer fields
 * bound to MdePositionPal. The constructor builds favourite buttons and, from a
 * semicolon-separated field list in the Belegart properties, generated entries whose submits run a
 * user-input event, a submit event and a focus move, in that order. Resolving a shipping unit
 * through SetVeNummer loads the pallet and fills those entries. Finishing through Ok_Clicked or a
 * favourite checks FormValid, validates, hands the values to AddKommisionierungEnde, pops the page
 * and completes ClosedTask.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Input;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Data.Services;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Tools;
using belnetor.Mde.Next.ViewModels;
using belnetor.Extensions.Http;
using MvvmHelpers.Commands;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class KommissionierungEndePage : ContentPage
    {
        /// <summary>
        /// Typ value in the pallet's load carrier list that SetVeNummer treats as the load carrier
        /// to preselect.
        /// </summary>
        private const Int16 LtTypLadungstraeger = 0;
        private readonly MdeBelegBuilderBase _mdeBuilder;
        /// <summary>
        /// Selects between the picking and put-away variants of every event name and favourite type
        /// used on this page.
        /// </summary>
        private readonly MdePositionsType _mdePositionsType;
        private ICommand _setVeNummerCommand;
        private string _veNummer;
        /// <summary>
        /// Generated entries keyed by the model property name as declared, e.g. "Bruttogewicht";
        /// SetVeNummer, the write-back and refresh helpers and the focus order all look fields up
        /// here, so fields absent from the list are simply skipped.
        /// </summary>
        private readonly Dictionary<string, IconedEntry> _genEntries = new Dictionary<string, IconedEntry>();
        /// <summary>
        /// Set while a generated entry's submit command runs; a second submit arriving meanwhile is
        /// dropped, not queued.
        /// </summary>
        private bool inSubmit = false;
        /// <summary>
        /// Set for the whole of SubmitKommissionierungEnde so the OK button and favourite taps
        /// cannot finish the same unit twice.
        /// </summary>
        private bool _kommissionierungEndeRunning = false;

        public string TitleCaption { get; set; }
        public string Subtitle { get; set; }
        /// <summary>
        /// Lets the caller await the page; SubmitKommissionierungEnde sets the result to true after
        /// the page has been popped.
        /// </summary>
        public Task<object> ClosedTask => _taskCompletionSource?.Task;
        internal TaskCompletionSource<object> _taskCompletionSource = new TaskCompletionSource<object>();

        /// <summary>
        /// These entries exist only when the field list requests them; every use checks them for
        /// null.
        /// </summary>
        private IconedEntry LadungstraegerEntry { get; set; }
        private IconedEntry LadungstraegerAnzahl { get; set; }

        public ISettingsService SettingsService { get; set; }
        public IHttpRequestProvider RequestProvider { get; set; }

        /// <summary>
        /// SetVeNummerCommand
        /// </summary>
        public ICommand SetVeNummerCommand
        {
            get => _setVeNummerCommand;
            set
            {
                _setVeNummerCommand = value;
                OnPropertyChanged(nameof(SetVeNummerCommand));
            }
        }

        /// <summary>
        /// Two of its values make the shipping unit mandatory in FormValid and put the VE entry
        /// first in the focus order.
        /// </summary>
        public OnlineKommNveRequiredMode NveRequiredMode { get; set; }

        public String VENummer
        {
            get => _veNummer;
            set
            {
                _veNummer = value;
                OnPropertyChanged(nameof(VENummer));
            }
        }

        public string Ladungstraeger
        {
            // Reads through to the resolved load carrier, so it is null until one is chosen,
            // scanned or taken from a pallet; the setter only raises change notification.
            get => LtItem?.Ladungstraeger;
            set => OnPropertyChanged(nameof(Ladungstraeger));
        }

        /// <summary>
        /// Model the generated entries bind to and that is passed to AddKommisionierungEnde;
        /// SetVeNummer resets and refills it from the pallet.
        /// </summary>
        public MdeBelegPositionReferenzPal MdePositionPal { get; set; } = new MdeBelegPositionReferenzPal();

        public LadungstraegerItem LtItem { get; set; }
        public string DefaultLT { get; set; }

        /// <summary>
        /// Count handed to AddKommisionierungEnde; SubmitKommissionierungEnde resets it to 1 and
        /// replaces it with the parsed count entry when that is above zero.
        /// </summary>
        public int LtItemAnzahl { get; set; }

        /// <summary>
        /// Cache of the load carrier list, filled on first use by GetLadungstraegers.
        /// </summary>
        public IEnumerable<LadungstraegerItem> Ladungstraegers { get; set; }

        /// <summary>
        /// Called with the model, the chosen load carrier and its count when the form is finished;
        /// false keeps the page open, and when no callback is set the page closes.
        /// </summary>
        public Func<MdeBelegPositionReferenzPal, LadungstraegerItem, int, Task<bool>> AddKommisionierungEnde { get; set; }

        public KommissionierungEndePage(MdeBelegBuilderBase mdeBelegBuilder, MdePositionsType mdePositionsType,
            string titleCaption, string subTitle, string defaultLT, OnlineKommNveRequiredMode nveRequiredMode)
        {
            TitleCaption = titleCaption;
            Subtitle = subTitle;
            DefaultLT = defaultLT;
            NveRequiredMode = nveRequiredMode;

            // InitializeComponent must run before InitFavorites and InitFields, which add children
            // to FavoritesStack and UserStack.
            InitializeComponent();
            _mdeBuilder = mdeBelegBuilder;
            _mdePositionsType = mdePositionsType;

            // Resolves a typed or scanned shipping unit; empty input does nothing, and passing
            // false makes a non-numeric value or an unknown pallet abort with false.
            SetVeNummerCommand = new AsyncCommand(async () =>
            {
                if (string.IsNullOrEmpty(VENummer))
                    return;

                await SetVeNummer(false);
            });

            // Favourites read _mdeBuilder and _mdePositionsType, so they are built only after both
            // fields are set.
            InitFavorites();

            // Without a non-empty field list under this property key the page shows only the
            // shipping unit entry and the favourites.
            if (!mdeBelegBuilder.MdeBelegart.Eigenschaften.TryGetValue(10068, out var fields))
                return;
            if (string.IsNullOrEmpty(fields))
                return;
            // InitFields is async void and not awaited, so the generated entries appear after the
            // constructor has returned, as its awaited events complete.
            InitFields(fields.Split(';'));
        }

        /// <summary>
        /// Gets Versandeinheit Nr
        /// </summary>
        private async Task<bool> SetVeNummer(bool favPressed)
        {
            try
            {
                // Each attempt starts from an empty pallet state: the error flag is cleared and
                // Versandeinheit is set to 0, which FormValid reads as no shipping unit.
                VENummerEntry.HasError = false;
                MdePositionPal.SetPalette(null);
                MdePositionPal.Versandeinheit = 0;
                short? Belegjahr = null;

                var eventType = _mdePositionsType == MdePositionsType.Kommissionierposition
                    ? BelegartenUserInputEvents.OnUserInputEanKommissionierungVe
                    : BelegartenUserInputEvents.OnUserInputEanEinlagerungVe;


                // VE/LP Eingabe für API Events rückrechnen
                var meRequest = await _mdeBuilder.ProcessUserInputEvent(eventType, VENummer);

                // When the event returns a shipping unit number, it replaces the input with "00"
                // in front, e.g. 123 becomes "00123", and a returned Belegjahr narrows the pallet
                // lookup.
                if (meRequest != null && meRequest.Versandeinheit.HasValue)
                {
                    VENummer = $"00{meRequest.Versandeinheit}";

                    if (meRequest.Belegjahr.HasValue) Belegjahr = meRequest.Belegjahr;
                }

                // The scanner parser may split the input into parts; an "SSCC" part, when present,
                // becomes the number that is looked up.
                var barCodeResult = await ScannerInputService.Parse(ScanField.VENummer, VENummer, _mdeBuilder.MdeBelegart);

                if (barCodeResult.ContainsKey("SSCC"))
                    VENummer = barCodeResult["SSCC"];

                // A non-numeric number stops a manual entry; for a favourite the lookup goes on
                // with vElng at 0, as TryParse leaves it.
                if (!long.TryParse(VENummer, out var vElng) && !favPressed) return false;

                var dataProviderPalette = new PalettenDataProvider(Navigation);
                var palItem = await dataProviderPalette.Get(vElng, Belegjahr);

                // A missing pallet on manual entry shows the number, followed by ":" and the year
                // when a year is known, and clears the input; a favourite goes on with a null
                // pallet.
                if (palItem == null && !favPressed)
                {
                    var fehlerMeldung = Belegjahr.HasValue
                        ? $"{vElng}:{Belegjahr.GetValueOrDefault()}"
                        : $"{vElng}";
                    new MdeBaseViewModel().ShowError(string.Format(AppResources.ErrorArtikelEanNveFailedToInit,
                        fehlerMeldung));
                    VENummer = null;
                    return false;
                }

                // BatchId keeps the input string as finally resolved, after any "00" prefix or
                // SSCC extraction.
                MdePositionPal.SetPalette(palItem);
                MdePositionPal.BatchId = VENummer;

                // Pallet values overwrite a field only when non-zero; a zero, a missing value or
                // no pallet leaves whatever the entry already shows. Weights use three decimals,
                // lengths two and counts none.
                if (_genEntries.ContainsKey("Bruttogewicht"))
                {
                    var bruttogewicht = palItem?.Bruttogewicht.GetValueOrDefault();
                    if (bruttogewicht.GetValueOrDefault() != 0)
                        _genEntries["Bruttogewicht"].Text = bruttogewicht.GetValueOrDefault().ToString("N3");
                }

                if (_genEntries.ContainsKey("Nettogewicht"))
                {
                    var nettogewicht = palItem?.Nettogewicht.GetValueOrDefault();
                    if (nettogewicht.GetValueOrDefault() != 0)
                        _genEntries["Nettogewicht"].Text = nettogewicht.GetValueOrDefault().ToString("N3");
                }


                if (_genEntries.ContainsKey("Taragewicht"))
                {
                    var taragewicht = palItem?.Taragewicht.GetValueOrDefault();
                    if (taragewicht.GetValueOrDefault() != 0)
                        _genEntries["Taragewicht"].Text = taragewicht.GetValueOrDefault().ToString("N3");
                }

                if (_genEntries.ContainsKey("Laenge"))
                {
                    var laenge = palItem?.Laenge.GetValueOrDefault();
                    if (laenge.GetValueOrDefault() != 0)
                        _genEntries["Laenge"].Text = laenge.GetValueOrDefault().ToString("N2");
                }

                if (_genEntries.ContainsKey("Breite"))
                {
                    var breite = palItem?.Breite.GetValueOrDefault();
                    if (breite.GetValueOrDefault() != 0)
                        _genEntries["Breite"].Text = breite.GetValueOrDefault().ToString("N2");
                }

                if (_genEntries.ContainsKey("Hoehe"))
                {
                    var hoehe = palItem?.Hoehe.GetValueOrDefault();
                    if (hoehe.GetValueOrDefault() != 0)
                        _genEntries["Hoehe"].Text = hoehe.GetValueOrDefault().ToString("N2");
                }

                if (_genEntries.ContainsKey("AnzahlLagen"))
                {
                    var anzahlLagen = palItem?.AnzahlLagen.GetValueOrDefault();
                    if (anzahlLagen.GetValueOrDefault() != 0)
                        _genEntries["AnzahlLagen"].Text = anzahlLagen.GetValueOrDefault().ToString("N0");
                }

                if (_genEntries.ContainsKey("AnzahlIEKartonProLage"))
                {
                    var anzahlIeKartonproLage = palItem?.AnzahlIEKartonProLage.GetValueOrDefault();
                    if (anzahlIeKartonproLage.GetValueOrDefault() != 0)
                        _genEntries["AnzahlIEKartonProLage"].Text = anzahlIeKartonproLage.GetValueOrDefault().ToString("N0");
                }

                // Preselects the pallet's load carrier of Typ 0; with no pallet or no such carrier
                // the count falls back to 1 and LtItem stays as it was.
                var ltPalette = palItem?.Ladungstraegern.Find(a => a.Typ == LtTypLadungstraeger);
                if (ltPalette != null)
                {
                    LtItem = ltPalette.ToLadungstragerItem();

                    if (LadungstraegerAnzahl != null)
                    {

                        // A missing or non-positive count shows and stores 1, e.g. Anzahl 0 gives
                        // "1", Anzahl 4 gives "4".
                        LadungstraegerAnzahl.Text = ltPalette.Anzahl.GetValueOrDefault() <= 0 ? "1" : ltPalette.Anzahl.GetValueOrDefault().ToString();
                        LtItemAnzahl = ltPalette.Anzahl > 0 ? ltPalette.Anzahl.GetValueOrDefault() : 1;
                    }

                    if (LadungstraegerEntry != null)
                    {
                        LadungstraegerEntry.Text = ltPalette.Ladungstraeger;
                        // Submitting runs the case-insensitive lookup in the load carrier list and
                        // then the user-input and submit events for it.
                        LadungstraegerEntry.SubmitCommand?.Execute(this);
                    }

                }
                else
                {
                    if (LadungstraegerAnzahl != null) LadungstraegerAnzahl.Text = "1";
                    LtItemAnzahl = 1;

                }

                // Once this point is reached the load carrier entry becomes read-only, even when
                // no pallet or carrier was found.
                if (LadungstraegerEntry != null)
                {
                    LadungstraegerEntry.IsReadonly = true;
                    LadungstraegerEntry.HasError = false;
                }
            }
            catch (Exception ex)
            {
                // Any failure in the events, parsing or lookup is shown as a message and reported
                // as false, so a favourite does not go on to finish the unit.
                new MdeBaseViewModel(Navigation).ShowError(ex.Message);
                return false;
            }

            return true;
        }

        private async Task<IEnumerable<LadungstraegerItem>> GetLadungstraegers()
        {
            // Loads the list once per page; later calls from the picker and the submit command
            // reuse it, even when it came back empty.
            if (Ladungstraegers == null)
                Ladungstraegers = await new LadungstraegerDataProvider(Navigation).Get();

            return Ladungstraegers;
        }

        private async Task<IconedEntry> GetLadungstraegerEntry(bool required)
        {
            // The trailing "*" in the title is what GetEntry2Focus and GetNextEntry2Focus read as
            // required.
            var entry = new IconedEntry
            {
                HasFrame = true,
                LeftIconCode = "\uEF6B",
                Title = required == true ? $"{AppResources.Ladungstraeger}*" : AppResources.Ladungstraeger,
                RightIconCode = "\uE8B6",
                RightIconVisible = true,
                MainFrameBorderColor = (Color)Xamarin.Forms.Application.Current.Resources["Blue"],
                ActiveBorderColor = (Color)Xamarin.Forms.Application.Current.Resources["BlueDarkest"],
                RightIconTappedCommand = new AsyncCommand(async () =>
                {
                    // The right icon opens a searchable picker over the cached load carriers;
                    // cancelling keeps the previous LtItem, and the entry then shows that item's
                    // name again.
                    var dataTemplate = Application.Current.Resources["LadungstraegerDataTemplate"] as DataTemplate;

                    var viewModel = new SelectItemBaseViewModel<LadungstraegerItem>(Navigation, dataTemplate)
                    {
                        Title = AppResources.CaptionSelectLadungstraeger,
                        SearchCaption = AppResources.CaptionSelectLadungstraeger,
                        GetExpression = (async () => await GetLadungstraegers())
                    };
                    // The filter matches the typed text case-insensitively against the load
                    // carrier name or, when present, its Matchcode.
                    viewModel.FilterExpression = () => viewModel.Data.Where(b =>
                        b.Ladungstraeger.ToString().ToLower().Contains(viewModel.Filter.ToLower()) ||
                        (b.Matchcode ?? "").ToLower().Contains(viewModel.Filter.ToLower()));

                    var ltItem = await Navigation.NavigateToListSearchable(viewModel);
                    if (ltItem != null)
                        LtItem = ltItem;

                    LadungstraegerEntry.Text = LtItem?.Ladungstraeger;

                    if (!string.IsNullOrWhiteSpace(LadungstraegerEntry.Text))
                        LadungstraegerEntry.SubmitCommand?.Execute(this);
                }),
                SubmitCommand = new AsyncCommand(async () =>
                {
                    // Submit accepts only a name found in the list, ignoring case; the listed
                    // spelling then replaces the typed text.
                    var ltValue = LadungstraegerEntry.Text?.Trim();

                    if (string.IsNullOrWhiteSpace(ltValue))
                        return;

                    var ladungstraeger = await GetLadungstraegers();
                    var ladungstraegerItem = ladungstraeger.FirstOrDefault(a => a.Ladungstraeger.ToLower() == ltValue.ToLower());
                    if (ladungstraegerItem != null)
                    {
                        LtItem = ladungstraegerItem;
                        LadungstraegerEntry.Text = ladungstraegerItem.Ladungstraeger;

                        // The user-input event may change the text, so the submit event runs only
                        // if text remains.
                        await UserInputEvent(LadungstraegerEntry,
                            "Ladungstraeger", false, LadungstraegerEntry.Text);

                        if (!string.IsNullOrWhiteSpace(LadungstraegerEntry.Text))
                            await SubmitEvent(LadungstraegerEntry,
                                "Ladungstraeger", false, LadungstraegerEntry.Text);
                    }
                    else
                    {
                        // An unknown name is rejected with an info message and the text cleared,
                        // without moving focus.
                        var mdeBaseViewModel = new MdeBaseViewModel(Navigation);
                        mdeBaseViewModel.ShowInfo(AppResources.ErrorInvalidInputLt);

                        LadungstraegerEntry.Text = null;
                        return;
                    }

                    await SetFocus(LadungstraegerEntry);
                })
            };

            // Binds the text to the Ladungstraeger path of the entry's binding context.
            entry.SetBinding(IconedEntry.TextProperty, "Ladungstraeger");

            if (required)
                entry.ValidationRules.Add(new NotNullValidator());

            // Stored before the init event so the submit command, which reads LadungstraegerEntry,
            // has an entry to work on.
            LadungstraegerEntry = entry;

            // An init event can preset the load carrier; a non-blank result is submitted like a
            // typed value.
            var ret = await InitFieldEvent("Ladungstraeger", false, DefaultLT);

            if (!string.IsNullOrWhiteSpace(ret) && LadungstraegerEntry != null)
            {
                LadungstraegerEntry.Text = ret;
                LadungstraegerEntry.SubmitCommand?.Execute(this);
            }

            return entry;
        }

        private async Task<IconedEntry> GetLadungstraegerAnzahlEntry(bool required)
        {
            // Numeric entry; a trailing "*" marks it required and goes with a greater-than-zero
            // rule.
            var entry = CreateEntry(AppResources.CaptionLadungstraegerAnzahl + (required ? "*" : ""), true);

            if (required)
                entry.ValidationRules.Add(new GreatorThanZeroValidator());
            // Uses the generic submit with event field "ladungstraegeranzahl", without amount
            // formatting or scale input.
            entry.SubmitCommand = BuildSetCommand(entry, "ladungstraegeranzahl", false, false);

            LadungstraegerAnzahl = entry;

            // InitFields later sets the text to "1", replacing any value this init event gave.
            var ret = await InitFieldEvent("LadungstraegerAnzahl", false, DefaultLT);

            if (!string.IsNullOrWhiteSpace(ret) && LadungstraegerAnzahl != null)
            {
                LadungstraegerAnzahl.Text = ret;
                LadungstraegerAnzahl.SubmitCommand?.Execute(this);
            }

            return entry;
        }
        /// <summary>
        /// Builds the requested entries: load carrier and count first, then one entry per listed
        /// model property in list order. A spec is a name, optionally ending with "!" for required,
        /// e.g. "Laenge!;Breite" gives a required Laenge and an optional Breite.
        /// </summary>
        private async void InitFields(string[] fields)
        {
            if (fields == null || fields.Length == 0)
                return;

            // Parse field list once: fields ending with '!' are mandatory
            var fieldSet = new HashSet<string>(
                fields
                    .Where(f => !string.IsNullOrWhiteSpace(f))
                    .Select(f => f.Trim()),
                StringComparer.OrdinalIgnoreCase);

            // Add LT and LT-Anzahl if requested
            await AddIfRequested(fieldSet, "ladungstraeger",
                async required =>
                {
                    var entry = await GetLadungstraegerEntry(required);
                    UserStack.Children.Add(entry);
                });
            // Added after the load carrier entry, so the count sits below it in UserStack.
            await AddIfRequested(fieldSet, "ladungstraegeranzahl",
                async required =>
                {
                    var entry = await GetLadungstraegerAnzahlEntry(required);
                    UserStack.Children.Add(entry);
                });

            // Build a lookup for model properties (case-insensitive)
            var props = typeof(MdeBelegPositionReferenzPal).GetProperties()
                .ToDictionary(p => p.Name, p => p, StringComparer.OrdinalIgnoreCase);

            // Each raw spec is matched against public properties of MdeBelegPositionReferenzPal
            // ignoring case; blank specs, anything containing VENummer, and names with no such
            // property produce no entry.
            foreach (var raw in fields)
            {
                if (string.IsNullOrWhiteSpace(raw))
                    continue;

                // Skip NVE / VE fields (handled separately)
                if (raw.IndexOf("VENummer", StringComparison.OrdinalIgnoreCase) >= 0)
                    continue;

                // TryParseFieldSpec strips the "!" and surrounding spaces and reports required.
                if (!TryParseFieldSpec(raw, out var fieldName, out var required))
                    continue;

                if (!props.TryGetValue(fieldName, out var property))
                    continue; // unknown field -> ignore

                // Create and configure entry
                var title = BuildTitle(property, required);
                // Numeric property types get a numeric keyboard; names ending in "gewicht" also
                // get the left icon.
                var entry = CreateEntry(
                    title,
                    property.PropertyType.IsNumericType(),
                    leftIconCode: property.Name.EndsWith("gewicht", StringComparison.OrdinalIgnoreCase)
                        ? "\uEF6B"
                        : (string)null);

                // addMengeParsing comes out true only for decimal properties and switches on
                // amount formatting in the init, user-input and submit paths.
                bool addMengeParsing;
                ConfigureNumericRules(entry, property, required, out addMengeParsing);

                // Bind
                entry.SetBinding(IconedEntry.TextProperty, new Binding(property.Name, source: MdePositionPal));

                // The init event may preset the value; a blank result keeps what the binding
                // shows.
                var ret = await InitFieldEvent(fieldName, addMengeParsing, DefaultLT);
                if (!string.IsNullOrWhiteSpace(ret))
                    entry.Text = ret;
                // A bound numeric value of 0 is shown as empty, so unset fields stay blank instead
                // of showing "0".
                if (entry.IsNummeric && entry.Text == "0")
                    entry.Text = null;

                // Wire submit
                var isGewicht = property.Name.EndsWith("gewicht", StringComparison.OrdinalIgnoreCase);
                // Weight fields additionally pass their text through GetWaageInput on submit.
                entry.SubmitCommand = BuildSetCommand(entry, property.Name, addMengeParsing, isGewicht);

                // Keyed by the declared property name, so "laenge!" in the list is stored as
                // "Laenge" and found by the pallet and event code.
                _genEntries[property.Name] = entry;

                UserStack.Children.Add(entry);
            }

            // Execute LT submit if present (independent of NVE field presence)
            LadungstraegerEntry?.SubmitCommand?.Execute(this);

            // A DefaultLT from the caller is applied last and submitted, so it wins over a load
            // carrier preset by the init event.
            if (!string.IsNullOrWhiteSpace(DefaultLT) && LadungstraegerEntry != null)
            {
                LadungstraegerEntry.Text = DefaultLT;
                LadungstraegerEntry.SubmitCommand?.Execute(this);
            }

            // The count starts at 1, and error flags raised while entries were set up are cleared
            // so the form opens without error marks.
            if (LadungstraegerAnzahl != null) LadungstraegerAnzahl.Text = "1";
            foreach (var genEntry in _genEntries.Values)
                genEntry.HasError = false;
        }
      
        /// <summary>
        /// Adds an entry when the set holds the base name or the base name with "!"; the "!" form
        /// decides required, e.g. "Ladungstraeger!" calls addAction(true), matching through the
        /// set's case-insensitive comparer.
        /// </summary>
        private static async Task AddIfRequested(
            HashSet<string> fieldSet,
            string baseName,
            Func<bool, Task> addAction)
        {
            bool optional = fieldSet.Contains(baseName);
            bool required = fieldSet.Contains(baseName + "!");

            if (optional || required)
                await addAction(required);
        }
        /// <summary>
        /// Splits a spec into name and required flag: " Hoehe ! " yields "Hoehe" and true, while
        /// "!" yields an empty name and false.
        /// </summary>
        private static bool TryParseFieldSpec(string raw, out string fieldName, out bool required)
        {
            raw = raw.Trim();
            if (raw.Length == 0)
            {
                fieldName = "";
                required = false;
                return false;
            }

            required = raw.EndsWith("!", StringComparison.Ordinal);
            fieldName = required ? raw.Substring(0, raw.Length - 1) : raw;
            fieldName = fieldName.Trim();
            return fieldName.Length > 0;
        }
        /// <summary>
        /// Known dimension and layer properties get localized captions, names ending in "gewicht"
        /// get the weight caption in parentheses, others keep the property name, and "*" is
        /// appended when required.
        /// </summary>
        private static string BuildTitle(PropertyInfo property, bool required)
        {
            var sb = new StringBuilder();

            if (property.Name.EndsWith("gewicht", StringComparison.OrdinalIgnoreCase))
                sb.Append($"{property.Name} ({AppResources.PhysikalischeGroesseGewicht})");
            else if (property.Name.Equals("Laenge", StringComparison.OrdinalIgnoreCase))
                sb.Append(AppResources.PhysikalischeGroesseLaenge);
            else if (property.Name.Equals("Breite", StringComparison.OrdinalIgnoreCase))
                sb.Append(AppResources.PhysikalischeGroesseBreite);
            else if (property.Name.Equals("Hoehe", StringComparison.OrdinalIgnoreCase))
                sb.Append(AppResources.PhysikalischeGroesseHoehe);
            else if (property.Name.Equals("AnzahlLagen", StringComparison.OrdinalIgnoreCase))
                sb.Append(AppResources.PhysikalischeGroesseAnzahlLagen);
            else if (property.Name.Equals("AnzahlIEKartonProLage", StringComparison.OrdinalIgnoreCase))
                sb.Append(AppResources.PhysikalischeGroesseAnzahlKartonJeLage);
            else
                sb.Append(property.Name);

            if (required)
                sb.Append("*");

            return sb.ToString();
        }
        /// <summary>
        /// IsNummeric set here is what InitFields reads when blanking a bound zero.
        /// </summary>
        private IconedEntry CreateEntry(string title, bool numeric, string leftIconCode = null)
        {
            var entry = new IconedEntry
            {
                Title = title,
                HasFrame = true,
                LeftIconCode = leftIconCode,
                MainFrameBorderColor = (Color)Xamarin.Forms.Application.Current.Resources["Blue"],
                ActiveBorderColor = (Color)Xamarin.Forms.Application.Current.Resources["BlueDarkest"]
            };

            if (numeric)
            {
                entry.Keyboard = Keyboard.Numeric;
                entry.IsNummeric = true;
            }
            return entry;
        }
        /// <summary>
        /// Non-numeric properties get no rules and addMengeParsing false. Required numeric fields
        /// must be greater than zero, the two count properties must be whole numbers, and decimal
        /// properties get the numeric rule plus amount formatting.
        /// </summary>
        private static void ConfigureNumericRules(
            IconedEntry entry,
            PropertyInfo property,
            bool required,
            out bool addMengeParsing)
        {
            addMengeParsing = false;

            if (!property.PropertyType.IsNumericType())
                return;

            if (required)
                entry.ValidationRules.Add(new GreatorThanZeroValidator());

            if (property.Name.Equals("AnzahlIEKartonProLage", StringComparison.OrdinalIgnoreCase) ||
                property.Name.Equals("AnzahlLagen", StringComparison.OrdinalIgnoreCase))
                entry.ValidationRules.Add(new IntValidator());

            if (property.PropertyType == typeof(decimal))
            {
                addMengeParsing = true;
                entry.ValidationRules.Add(new NummericValidator());
            }
        }
        private AsyncCommand BuildSetCommand(
    IconedEntry entry,
    string eventFieldName,
    bool addMengeParsing,
    bool addWaageInput)
        {
            return new AsyncCommand(async () =>
            {
                // Drops overlapping submits from this page's generated and count entries.
                if (inSubmit) return;
                inSubmit = true;

                // Waits in 100 ms steps until the page's IsBusy is cleared, then holds it so only
                // one event sequence runs at a time.
                while (IsBusy)
                    await Task.Delay(100);

                IsBusy = true;
                try
                {
                    // wir müssen sofort (beim Sumit) die zurück gelesenen Werte schicken, damit hier aufgrund
                    // von Abhängigkeiten die neuen Minimalwerte berechnet werden können.
                    await UserInputEvent(entry, eventFieldName, addMengeParsing, Ladungstraeger);

                    if (addMengeParsing)
                        entry.Text = entry.Text.FormatMengeCurrentCulture().ToString();

                    if (addWaageInput)
                        entry.Text = await new MdeBaseViewModel().GetWaageInput(entry.Text);

                    // An emptied field is not sent to the submit event and counts as valid here.
                    if (string.IsNullOrEmpty(entry.Text))
                        entry.HasError = false;
                    else
                    {
                        await SubmitEvent(entry, eventFieldName, addMengeParsing, Ladungstraeger);

                        entry.HasError = false;


                        // Moves focus to the entry GetNextEntry2Focus picks after this one.
                        await SetFocus(entry);
                    }
                }
                finally
                {
                    // Both flags are released even when an event throws.
                    IsBusy = false;
                    inSubmit = false;
                }
            });
        }
        /// <summary>
        /// InitFavorites
        /// </summary>
        private void InitFavorites()
        {
            // Favourites of the type matching the position kind apply when they have no user or
            // belong to the document's MdeErfasser, ignoring case. Sorting UserName descending
            // puts user-specific favourites before shared ones, then by SortierIndex.
            var favType = _mdePositionsType == MdePositionsType.Kommissionierposition ? FavoritTyp.VeFavoritenKommissionierung : FavoritTyp.VeFavoritenEinlagerung;
            var favBelegart = _mdeBuilder.MdeBelegart.Favoriten
                .Where(a => a.Typ == favType &&
                            (string.IsNullOrWhiteSpace(a.UserName) ||
                             a.UserName.ToLower() == this._mdeBuilder.MdeBeleg.MdeErfasser.ToLower()))
                .OrderByDescending(a => a.UserName)
                .ThenBy(a => a.SortierIndex);

            Grid gridFavorit = null;

            // 👉 maximal 3 Spalten
            for (var index = 0; index < favBelegart.Count(); index += 3)
            {
                // Neue Zeile
                gridFavorit = new Grid { HorizontalOptions = LayoutOptions.FillAndExpand };
                // Each Grid is one row of up to three equal star-width columns.
                FavoritesStack.Children.Add(gridFavorit);

                for (var row = 0; row < 3; row++)
                {
                    // row is the column position inside the current grid; the button shows
                    // favourite number index + row of the sorted list.
                    var favoriten = favBelegart.ElementAt(index + row);

                    gridFavorit.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });

                    // Uses the favourite's hex colour when one is set, else the Interactive
                    // resource colour.
                    Button buttonFavorit = new Button
                    {
                        Text = favoriten.Matchcode,
                        CornerRadius = 4,
                        FontSize = 16,
                        VerticalOptions = LayoutOptions.FillAndExpand,
                        HorizontalOptions = LayoutOptions.FillAndExpand,
                        BackgroundColor = !string.IsNullOrWhiteSpace(favoriten.FarbeIdHex) ? Color.FromHex(favoriten.FarbeIdHex) : (Color)Xamarin.Forms.Application.Current.Resources["Interactive"],
                        TextColor = Color.White,
                        MinimumHeightRequest = 48,
                        HeightRequest = 48,
                    };

                    // favoriten is declared inside the loop, so each handler keeps its own
                    // favourite.
                    buttonFavorit.Clicked += async (s, e) =>
                    {
                        // A favorite sets the shipping unit and, if the form is valid, finishes
                        // the unit right away without the confirm button. While a unit is being
                        // finished, a tap neither replaces its shipping unit nor adds it again.
                        if (_kommissionierungEndeRunning) return;
                        VENummer = favoriten.Wert;

                        if (await SetVeNummer(true))
                        {
                            if (FormValid())
                                await SubmitKommissionierungEnde();
                        }

                    };
                    Grid.SetColumn(buttonFavorit, row);
                    gridFavorit.Children.Add(buttonFavorit);

                    // Stops after the third column or after the last favourite; e.g. with 5
                    // favourites the second row ends at 3 + 1 = 4 and holds two buttons.
                    if (row == 2)
                        break;

                    if (index + row >= favBelegart.Count()-1)
                        break;




                }

                // After the row starting at index 9 the method returns, so at most four rows of
                // three favourites are shown.
                if (index >= 9)
                    return;
            }
        }

        /// <summary>
        /// FormValid
        /// </summary>
        bool FormValid()
        {
            // Collects every error instead of stopping at the first, so all invalid fields get
            // marked.
            var formValid = true;
            if (LadungstraegerEntry != null)
            {
                // Text that differs from the resolved LtItem name is submitted first; Execute does
                // not wait for the async lookup, so the check below sees the state at the
                // command's first await.
                if (!string.IsNullOrEmpty(LadungstraegerEntry.Text) && LadungstraegerEntry.Text != Ladungstraeger)
                {
                    LadungstraegerEntry.SubmitCommand.Execute(null);

                    if (string.IsNullOrEmpty(LadungstraegerEntry.Text) || Ladungstraegers == null)
                        formValid = false;
                }

                if (LadungstraegerEntry.HasError)
                    formValid = false;
            }

            if (LadungstraegerAnzahl != null)
            {
                if (LadungstraegerAnzahl.HasError)
                    formValid = false;
            }

            foreach (var entry in _genEntries.Values)
            {
                // Validate runs each entry's rules now, so untouched required fields are flagged
                // too.
                entry.Validate();
                if (entry.HasError)
                    formValid = false;
            }

            // In both required modes a Versandeinheit still at 0 fails the form and marks the VE
            // entry with the not-null message.
            if ((NveRequiredMode == OnlineKommNveRequiredMode.RequiredForBuchungAndOnCommitKopfaktion
                 || NveRequiredMode == OnlineKommNveRequiredMode.RequiredForOnCommitKopfaktion)
                     && MdePositionPal.Versandeinheit == 0)
            {
                VENummerEntry.HasError = true;
                VENummerEntry.ErrorMessage = AppResources.ErrorValueNotNull;
                formValid = false;
            }

            return formValid;
        }

        /// <summary>
        /// Ok_Clicked
        /// </summary>
        async void Ok_Clicked(object sender, EventArgs e)
        {
            // Ignored while a finish is running.
            if (_kommissionierungEndeRunning) return;
            if (FormValid())
            {
                // A number typed but not yet resolved, one whose text differs from the model's
                // Versandeinheit, is resolved first and the click ends there; the user confirms
                // again after the lookup.
                if (!string.IsNullOrEmpty(this.VENummer) && this.VENummer != this.MdePositionPal.Versandeinheit.ToString())
                {
                    this.SetVeNummerCommand.Execute(null);
                    return;
                }

                await SubmitKommissionierungEnde();
            }
        }

        private async Task SubmitKommissionierungEnde()
        {
            if (_kommissionierungEndeRunning) return;
            _kommissionierungEndeRunning = true;
            try
            {
                // An empty, non-numeric or non-positive count entry yields 1, e.g. "0" or "x"
                // gives 1 and "3" gives 3.
                LtItemAnzahl = 1;
                if (this.LadungstraegerAnzahl != null)
                {
                    Int32.TryParse(this.LadungstraegerAnzahl.Text, out var ltAnzahl);

                    if (ltAnzahl > 0)
                        this.LtItemAnzahl = ltAnzahl;
                }

                var eventTyp = _mdePositionsType == MdePositionsType.Kommissionierposition
                    ? BelegartenSubmitEvents.OnSubmitEanKommissionierungVe
                    : BelegartenSubmitEvents.OnSubmitEanEinlagerungVe;

                // Validierung der Eingaben
                var valid = await _mdeBuilder.ValidateEvent(eventTyp, this.VENummer);
                // A failed validate event keeps the page open and requests the initial focus.
                if (!valid)
                {
                    await SetFocus(null);
                    return;
                }

                var ret = true;
                if (this.AddKommisionierungEnde != null)
                    ret = await this.AddKommisionierungEnde(this.MdePositionPal, this.LtItem, this.LtItemAnzahl);

                if (!ret)
                    return;

                // The page is popped before the result is set, so a caller awaiting ClosedTask
                // resumes after the navigation.
                await Navigation.PopAsync();

                this._taskCompletionSource.SetResult(true);
            }
            finally
            {
                // Released on every path, including a failed validation or a false callback, so
                // the user can try again.
                _kommissionierungEndeRunning = false;
            }
        }
        
        /// <summary>
        /// Asks the builder for a preset value of one field, with the event named as the init event
        /// plus "." and the field name. Returns null when there is no response or its Input is
        /// blank, else the Input, reformatted as an amount for decimal fields.
        /// </summary>
        private async Task<string> InitFieldEvent(string eventFieldName, bool addMengeParsing, string ladungstraeger)
        {
            // Belegart bestimmen
            var eventNameInitField = _mdePositionsType == MdePositionsType.Einlagerposition
                ? BelegartenInitFieldEvents.OnInitFieldEanEinlagerungKomponenten
                : BelegartenInitFieldEvents.OnInitFieldEanKommissionierungKomponenten;


            var request = _mdeBuilder._belegartenEventsService.GetRequest(_mdeBuilder);
            request.EventName = $"{eventNameInitField }.{eventFieldName}";
            request.Ladungstraeger = ladungstraeger;
            var ret = await _mdeBuilder.ProcessInitFieldEvent(request);

            return ret != null && !string.IsNullOrWhiteSpace(ret.Input) ? addMengeParsing ? ret.Input.FormatMengeCurrentCulture().ToString() : ret.Input : null;
        }
        /// <summary>
        /// Sends the entry's text together with the current values of all generated fields; a
        /// non-blank Input in the response replaces the text, and the other fields are refreshed
        /// from the response.
        /// </summary>
        private async Task UserInputEvent(IconedEntry entry, string eventFieldName, bool addMengeParsing, string ladungstraeger)
        {
            // Belegart bestimmen
            var eventNameUserInput = _mdePositionsType == MdePositionsType.Einlagerposition
                ? BelegartenUserInputEvents.OnUserInputEanEinlagerungKomponenten
                    : BelegartenUserInputEvents.OnUserInputEanKommissionierungKomponenten;

            var request = _mdeBuilder._belegartenEventsService.GetRequest(_mdeBuilder);
            request.EventName = $"{eventNameUserInput }.{eventFieldName}";
            // The load carrier sent is the Ladungstraeger property, which reads the resolved
            // LtItem.
            request.Ladungstraeger = Ladungstraeger;
            // Fills the request's weight, dimension and layer values from the entries before Input
            // is set.
            UserInputEventWriteBackAllFields(request);
            request.Input = entry.Text;
            var ret = await _mdeBuilder.ProcessUserInputEvent(request);
            if (ret != null && !string.IsNullOrWhiteSpace(ret.Input))
                entry.Text = addMengeParsing ? ret.Input.FormatMengeCurrentCulture().ToString() : ret.Input;

            // Skalierung der Felder aus Event
            if (ret != null)
            {
                UserInputEventRefreshFields(eventFieldName, ret);
            }
        }

        /// <summary>
        /// Copies event results into the other generated fields; the field that raised the event is
        /// left alone so the user's own input is not overwritten.
        /// </summary>
        private void UserInputEventRefreshFields(string eventFieldName, MdeBelegartenEventRequest response)
        {
            RefreshDecimalField(eventFieldName, "Bruttogewicht", response.Bruttogewicht);
            RefreshDecimalField(eventFieldName, "Nettogewicht", response.Nettogewicht);
            RefreshDecimalField(eventFieldName, "Taragewicht", response.Taragewicht);
            RefreshDecimalField(eventFieldName, "Laenge", response.Laenge);
            RefreshDecimalField(eventFieldName, "Breite", response.Breite);
            RefreshDecimalField(eventFieldName, "Hoehe", response.Hoehe);
            RefreshIntField(eventFieldName, "AnzahlLagen", response.AnzahlLagen);
            RefreshIntField(eventFieldName, "AnzahlIEKartonProLage", response.AnzahlIEKartonProLage);
        }
        private void RefreshDecimalField(string eventFieldName, string fieldName, decimal? value)
        {
            // Null values and fields not on the form are skipped; e.g. a Bruttogewicht of 12.5 is
            // written as "12.500" and then formatted for the current culture.
            if (!string.Equals(eventFieldName, fieldName, StringComparison.OrdinalIgnoreCase) && value != null &&
                _genEntries.TryGetValue(fieldName, out var entry))
                entry.Text = value.Value.ToString("N3").FormatMengeCurrentCulture().ToString();
        }
        private void RefreshIntField(string eventFieldName, string fieldName, int? value)
        {
            // Counts are written without decimals, with group separators from the N0 format for
            // large values.
            if (!string.Equals(eventFieldName, fieldName, StringComparison.OrdinalIgnoreCase) && value != null && _genEntries.TryGetValue(fieldName, out var entry))
                entry.Text = value.Value.ToString("N0");
        }

        /// <summary>
        /// Copies each generated field's text into the matching property of the outgoing request.
        /// </summary>
        private void UserInputEventWriteBackAllFields(MdeBelegartenEventRequest response)
        {
            WriteBackDecimalField("Bruttogewicht", v => response.Bruttogewicht = v);
            WriteBackDecimalField("Nettogewicht", v => response.Nettogewicht = v);
            WriteBackDecimalField("Taragewicht", v => response.Taragewicht = v);
            WriteBackDecimalField("Laenge", v => response.Laenge = v);
            WriteBackDecimalField("Breite", v => response.Breite = v);
            WriteBackDecimalField("Hoehe", v => response.Hoehe = v);
            WriteBackIntField("AnzahlLagen", v => response.AnzahlLagen = v);
            WriteBackIntField("AnzahlIEKartonProLage", v => response.AnzahlIEKartonProLage = v);
        }
        private void WriteBackDecimalField(string fieldName, Action<decimal?> setValue)
        {
            // A missing entry leaves the request value untouched, blank text sends null, and text
            // that does not parse in the current culture also leaves the value as GetRequest set
            // it; e.g. under de-DE "1.234,5" sends 1234.5.
            if (!_genEntries.TryGetValue(fieldName, out var e))
                return;

            if (string.IsNullOrWhiteSpace(e.Text))
            {
                setValue(null);
                return;
            }

            if (decimal.TryParse(e.Text, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.CurrentCulture, out var d))
                setValue(d);
        }
        private void WriteBackIntField(string fieldName, Action<int?> setValue)
        {
            // Same rules for whole numbers; NumberStyles.Any lets "1.000" pass as 1000 under
            // de-DE, while a value with non-zero fractional digits fails to parse and is not sent.
            if (!_genEntries.TryGetValue(fieldName, out var e))
                return;

            if (string.IsNullOrWhiteSpace(e.Text))
            {
                setValue(null);
                return;
            }

            if (int.TryParse(e.Text, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.CurrentCulture, out var i))
                setValue(i);
        }

        private async Task SubmitEvent(IconedEntry entry, string eventFieldName, bool addMengeParsing, string ladungstraeger)
        {
            // de-de notation "100.500" > 100.5 -> gültiger Beleg
            // den gleichen String würde ".7" -> 0.7M einen gültigen Beleg erfordern
            // und "100." -> 100M auch ein gültigen Beleg

            var eventNameSubmit = _mdePositionsType == MdePositionsType.Einlagerposition
                ? BelegartenSubmitEvents.OnSubmitEanEinlagerungKomponenten
                    : BelegartenSubmitEvents.OnSubmitEanKommissionierungKomponenten;

            // This GetRequest overload takes the submit event name, and the field name is appended
            // to the name it returns.
            var request = _mdeBuilder._belegartenEventsService.GetRequest(eventNameSubmit, _mdeBuilder);
            request.EventName = $"{request.EventName }.{eventFieldName}";
            request.Ladungstraeger = ladungstraeger;
            UserInputEventWriteBackAllFields(request);

            // Decimal input is sent without the current culture's group separators.
            var groupSeparator = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator;
            // Only decimal fields lose group separators, e.g. de-DE "1.234,5" is sent as "1234,5";
            // other fields send the text unchanged.
            request.Input = addMengeParsing && !string.IsNullOrEmpty(groupSeparator) ? entry.Text.Replace(groupSeparator, "") : entry.Text;
            var ok = await _mdeBuilder.ValidateEvent(request);
            // A rejected value is cleared and the entry marked with the invalid-input message.
            if (!ok)
            {
                entry.Text = null;
                entry.ErrorMessage = AppResources.ErrorInvalidInput;
                entry.HasError = true;
                return;
            }
        }

        /// <summary>
        /// Initial focus order: the VE entry when a shipping unit is required, else the required
        /// load carrier, the required count, the first required generic entry, and finally the VE
        /// entry.
        /// </summary>
        private IconedEntry GetEntry2Focus()
        {
            if (NveRequiredMode == OnlineKommNveRequiredMode.RequiredForBuchungAndOnCommitKopfaktion
                     || NveRequiredMode == OnlineKommNveRequiredMode.RequiredForOnCommitKopfaktion)
                return VENummerEntry;

            if (LadungstraegerEntry != null && LadungstraegerEntry.Title.EndsWith("*"))
                return LadungstraegerEntry;

            if (LadungstraegerAnzahl != null && LadungstraegerAnzahl.Title.EndsWith("*"))
                return LadungstraegerAnzahl;

            var entryHasFocus = _genEntries.Values.FirstOrDefault(a => a.Title.EndsWith("*"));
            if (entryHasFocus == null)
                return VENummerEntry;

            return entryHasFocus;
        }

        /// <summary>
        /// From the load carrier or count entry, focus goes to the first generic entry, and from a
        /// generic entry to the one enumerated after it. Past the last one, or for any other entry,
        /// the GetEntry2Focus priority applies, e.g. leaving the last field in a VE-required mode
        /// returns to the VE entry.
        /// </summary>
        private IconedEntry GetNextEntry2Focus(IconedEntry entry)
        {
            if (entry == null)
                return GetEntry2Focus();

            if (entry == LadungstraegerEntry && _genEntries.Any())
                return _genEntries.Values.FirstOrDefault();

            if (entry == LadungstraegerAnzahl && _genEntries.Any())
                return _genEntries.Values.FirstOrDefault();

            var counter = 0;

            var entryList = _genEntries.Values.ToList();
            foreach (var a in entryList)
            {
                if (a == entry)
                {
                    if (entryList.Count > counter + 1)
                        return entryList[counter + 1];
                    break;
                }

                counter++;
            }

            if (NveRequiredMode == OnlineKommNveRequiredMode.RequiredForBuchungAndOnCommitKopfaktion
                     || NveRequiredMode == OnlineKommNveRequiredMode.RequiredForOnCommitKopfaktion)
                return VENummerEntry;

            if (LadungstraegerEntry != null && LadungstraegerEntry.Title.EndsWith("*"))
                return LadungstraegerEntry;

            if (LadungstraegerAnzahl != null && LadungstraegerAnzahl.Title.EndsWith("*"))
                return LadungstraegerAnzahl;

            var entryHasFocus = _genEntries.Values.FirstOrDefault(a => a.Title.EndsWith("*"));
            if (entryHasFocus == null)
                return VENummerEntry;

            return entryHasFocus;
        }

        /// <summary>
        /// Gates null focus requests in SetFocus.
        /// </summary>
        private int _focusCounter = 0;

        /// <summary>
        /// A null entry asks for the initial focus and is ignored once _focusCounter is above zero.
        /// </summary>
        private async Task SetFocus(IconedEntry entry)
        {
            if (_focusCounter > 0 && entry == null)
                return;

            var entry2Focus = GetNextEntry2Focus(entry);

            if (entry == null)
                entry = VENummerEntry;

            entry2Focus.Focus();

            // The short delay lets focus settle before the text is selected on the main thread.
            await Task.Delay(100);

            this.Dispatcher.BeginInvokeOnMainThread(() =>
            {
                // Cursor at 0 with a selection over the whole text means the next keystroke or
                // scan replaces the old value.
                entry2Focus.entryElement.CursorPosition = 0;
                if (!string.IsNullOrWhiteSpace(entry2Focus.entryElement.Text))
                    entry2Focus.entryElement.SelectionLength = entry2Focus.entryElement.Text.Length;
            });

            if (entry == null)
                _focusCounter++;
        }

        /// <summary>
        /// Each time the page appears the initial focus is requested, subject to the _focusCounter
        /// gate.
        /// </summary>
        protected override async void OnAppearing()
        {
            base.OnAppearing();
            await SetFocus(null);
        }

    }
}
