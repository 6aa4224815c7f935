/*
 * Builds an input form for a position's batch analysis values. For each analysis that has a
 * MerkmalItem it adds a date picker, checkbox or text entry to UserStack, binds it to that
 * analysis and keeps it in _genEntries under its MerkmalID. While the user edits, each control
 * sends a user input event and then a submit event through the builder, which may replace or
 * reject the value. Submit sets the sign of Bool values, validates every entry, pops the page and
 * completes ClosedTask with the analyses. A back press pops the page and completes ClosedTask with
 * null, and the submitted flag lets only the first of these complete it.
 */
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.ViewModels;
using MvvmHelpers.Commands;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.CommunityToolkit.UI.Views;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views;

[XamlCompilation(XamlCompilationOptions.Compile)]
public partial class ChargenAnalysenPage : AndroidBackButtonContentPage
{
    #region Private Members
    /// <summary>
    /// Used to pop this page and to push the value selection page; only the full constructor sets
    /// it.
    /// </summary>
    private readonly INavigation _navigation;
    private readonly MdeBelegPosition _mdePos;
    private readonly MdeBelegBuilderBase _mdeBuilder;
    /// <summary>
    /// The controls edit these analyses in place through their bindings, and the same sequence is
    /// the ClosedTask result after a valid submit.
    /// </summary>
    private readonly IEnumerable<MdeBelegPositionReferenzChAnalyse> _mdeAnalysen;
    private ICommand _submitCommand;
    #endregion

    #region Public Members
    public string TitleCaption { get; set; }
    public string Subtitle { get; set; }
    /// <summary>
    /// Callers await this to learn the outcome: the analyses after a valid submit, or null after a
    /// back press.
    /// </summary>
    public Task<object> ClosedTask => _taskCompletionSource?.Task;
    public ICommand SubmitCommand
    {
        get => _submitCommand;
        set
        {
            _submitCommand = value;
            // Raises the change notification so a binding on SubmitCommand picks up the command
            // assigned in the constructor.
            OnPropertyChanged(nameof(SubmitCommand));
        }
    }
    #endregion

    #region Public Field
    /// <summary>
    /// Completed at most once, guarded by submitted, because a second SetResult on a
    /// TaskCompletionSource throws.
    /// </summary>
    internal TaskCompletionSource<object> _taskCompletionSource = new();
    #endregion

    #region Private Fields
    /// <summary>
    /// Maps the MerkmalID text of each analysis to its control; FormValid walks the values.
    /// </summary>
    private readonly Dictionary<string, object> _genEntries = new();
    /// <summary>
    /// Set by the first valid submit or the first back press; after that, both do nothing more.
    /// </summary>
    private bool submitted = false;
    #endregion

    #region Public Constructors
    /// <exclude />
    public ChargenAnalysenPage() => InitializeComponent();
    /// <summary>
    /// Stores the builder, position and analyses, builds one control per analysis and wires Submit;
    /// the back button is routed to OnBackButtonPressed only when EnableBackButtonOverride is set.
    /// </summary>
    public ChargenAnalysenPage(INavigation navigation, MdeBelegBuilderBase mdeBuilder, MdeBelegPosition mdePos, string titleCaption, string subTitle, IEnumerable<MdeBelegPositionReferenzChAnalyse> mdeAnalysen)
    {
        _navigation = navigation;
        TitleCaption = titleCaption;
        Subtitle = subTitle;
        _mdeBuilder = mdeBuilder;
        _mdePos = mdePos;
        _mdeAnalysen = mdeAnalysen;
        // Must run before InitFields, which adds its controls to UserStack, and UserStack comes
        // from the XAML.
        InitializeComponent();
        InitFields(_mdeAnalysen);
        SubmitCommand = new AsyncCommand(Submit);
        if (EnableBackButtonOverride)
        {
            CustomBackButtonAction = () => OnBackButtonPressed();
        }
    }
    #endregion

    #region Public Method
    /// <summary>
    /// A Handmodus of 0 places content at the end. Any other value, or a missing MdeUser (null is
    /// not 0), places it at the start.
    /// </summary>
    public LayoutOptions MdeUserHandMode => _mdeBuilder._settingsService.MdeUser?.Handmodus == 0 ? LayoutOptions.EndAndExpand : LayoutOptions.StartAndExpand;
    #endregion

    #region Private Method
    private void InitFields(IEnumerable<MdeBelegPositionReferenzChAnalyse> analysen)
    {
        // An analysis without a MerkmalItem gets no control and no entry in _genEntries.
        foreach (var field in analysen.Where(a => a.MerkmalItem != null))
        {
            if (field.MerkmalItem.Type == (short)MerkmalTyp.DateTime)
            {
                var entry = GetDatePicker(field);
                // Dictionary.Add throws when two analyses share a MerkmalID, and the exception
                // escapes the constructor.
                _genEntries.Add(field.MerkmalID.ToString(), entry);
                UserStack.Children.Add(entry);
            }
            else if (field.MerkmalItem.Type == (short)MerkmalTyp.Bool)
            {
                var checkBox = GetCheckBox(field);
                _genEntries.Add(field.MerkmalID.ToString(), checkBox);
                UserStack.Children.Add(checkBox);
            }
            else
            {
                // Every type other than DateTime and Bool, the numeric types included, gets a text
                // entry.
                var entry = GetEntry(field);
                _genEntries.Add(field.MerkmalID.ToString(), entry);
                UserStack.Children.Add(entry);
            }
        }
    }
    private IconedEntryDatePicker GetDatePicker(MdeBelegPositionReferenzChAnalyse item)
    {
        // A Nullable value other than -1 marks the field as required: "*" is added to the caption,
        // so "Wert" becomes "Wert*", and a NotNullValidator is added further down.
        var caption = item.MerkmalItem.Nullable != -1 ? $"{item.MerkmalItem.Bezeichnung}*" : item.MerkmalItem.Bezeichnung;
        var entry = new IconedEntryDatePicker()
        {
            Title = caption,
            HasFrame = true,
            MainFrameBorderColor = (Color)Application.Current.Resources["Blue"],
            ActiveBorderColor = (Color)Application.Current.Resources["BlueDarkest"],
            BindingContext = item
        };
        // On submit, this waits for other field checks, lets the builder preset the date through a
        // user input event, and then sends the date as a submit event.
        entry.SubmitCommand = new AsyncCommand(async () =>
        {
            while (IsBusy) await Task.Delay(100);
            // Polling every 100 ms and then claiming IsBusy makes the field checks run one after
            // another.
            IsBusy = true;
            try
            {
                var uirequest = _mdeBuilder._belegartenEventsService.GetRequest(_mdeBuilder, _mdePos);
                uirequest.EventName = $"{BelegartenUserInputEvents.UserInputAnalysemerkmal}.{item.MerkmalItem.MerkmalID}";
                var response = await _mdeBuilder.ProcessUserInputEvent(uirequest);
                // A date from the user input event is used only when it parses, day-first (the form
                // dates are sent in) before the current culture; otherwise the picked date stays.
                if (response != null && !string.IsNullOrWhiteSpace(response.Input) &&
                    (DateTime.TryParseExact(response.Input, "d.M.yyyy", CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, out var resDate) || DateTime.TryParse(response.Input, out resDate)))
                {
                    entry.Date = resDate;
                }
                // The MerkmalID is appended to the event name so the builder can tell which
                // characteristic the value belongs to.
                var request = _mdeBuilder._belegartenEventsService.GetRequest(BelegartenSubmitEvents.SubmitAnalysemerkmal, _mdeBuilder, _mdePos);
                request.EventName += $".{item.MerkmalItem.MerkmalID}";
                // The date is sent as two-digit day and month and a four-digit year. With no date,
                // GetValueOrDefault gives DateTime.MinValue, which is sent as 01.01.0001.
                request.Input = entry.Date.GetValueOrDefault().ToString("dd.MM.yyyy");

                // The picked date stays whatever ValidateEvent returns.
                await _mdeBuilder.ValidateEvent(request);
            }
            finally
            {
                // Released in finally, so an exception in either event does not block the fields
                // waiting on IsBusy.
                IsBusy = false;
            }
        });
        // The picked date is written back to IstwertDate of the analysis.
        entry.SetBinding(IconedEntryDatePicker.DateProperty, nameof(MdeBelegPositionReferenzChAnalyse.IstwertDate));
        if (item.MerkmalItem.Nullable != -1)
            entry.ValidationRules.Add(new NotNullValidator());
        return entry;
    }
    private IconedCheckBox GetCheckBox(MdeBelegPositionReferenzChAnalyse item)
    {
        var caption = item.MerkmalItem.Nullable != -1 ? $"{item.MerkmalItem.Bezeichnung}*" : item.MerkmalItem.Bezeichnung;
        var checkboxEntry = new IconedCheckBox()
        {
            Text = caption,
            Checked = false,
            FrameBorderColor = (Color)Application.Current.Resources["Blue"],
            BindingContext = item
        };
        // Runs on every change and sends the state as the text True or False; if the builder
        // rejects it, Undo restores the previous state. This command does not wait on IsBusy.
        checkboxEntry.CheckedChangedCommand = new AsyncCommand(async () =>
        {
            var request = _mdeBuilder._belegartenEventsService.GetRequest(BelegartenSubmitEvents.SubmitAnalysemerkmal, _mdeBuilder, _mdePos);
            request.EventName += $".{item.MerkmalItem.MerkmalID}";
            request.Input = checkboxEntry.Checked.ToString();
            if (!await _mdeBuilder.ValidateEvent(request)) checkboxEntry.Undo();
        });
        // The checked state is bound to the numeric IstwertNum, which Submit later signs.
        checkboxEntry.SetBinding(IconedCheckBox.CheckedProperty, nameof(MdeBelegPositionReferenzChAnalyse.IstwertNum));
        return checkboxEntry;
    }
    private IconedEntry GetEntry(MdeBelegPositionReferenzChAnalyse item)
    {
        var caption = item.MerkmalItem.Nullable != -1 ? $"{item.MerkmalItem.Bezeichnung}*" : item.MerkmalItem.Bezeichnung;
        var iconEntry = new IconedEntry()
        {
            Title = caption,
            HasFrame = true,
            MainFrameBorderColor = (Color)Application.Current.Resources["Blue"],
            ActiveBorderColor = (Color)Application.Current.Resources["BlueDarkest"],
            BindingContext = item
        };
        // Each entry has its own flag, so a check of one entry does not drop that of another.
        var inSubmit = false;
        // Runs when focus leaves the field and on submit. inSubmit drops a call while one for this
        // entry is still running, and IsBusy orders it with the other fields.
        iconEntry.UnfocusedCommand = new AsyncCommand(async () =>
        {
            if (inSubmit)
                return;
            inSubmit = true;
            while (IsBusy)
                await Task.Delay(100);
            IsBusy = true;
            try
            {
                var uirequest = _mdeBuilder._belegartenEventsService.GetRequest(_mdeBuilder, _mdePos);
                uirequest.EventName = $"{BelegartenUserInputEvents.UserInputAnalysemerkmal}.{item.MerkmalItem.MerkmalID}";
                var response = await _mdeBuilder.ProcessUserInputEvent(uirequest);
                // A non-blank response from the user input event replaces the typed text.
                if (response != null && !string.IsNullOrWhiteSpace(response.Input))
                {
                    iconEntry.Text = response.Input;
                }

                // An empty field sends no submit event; for a required field, the NotNullValidator
                // catches it in FormValid.
                if (!string.IsNullOrEmpty(iconEntry.Text))
                {
                    var request = _mdeBuilder._belegartenEventsService.GetRequest(BelegartenSubmitEvents.SubmitAnalysemerkmal, _mdeBuilder, _mdePos);
                    request.EventName += $".{item.MerkmalItem.MerkmalID}";
                    request.Input = iconEntry.Text;

                    // A rejected value is cleared and an error is shown; the return still runs the
                    // finally block, which resets both flags.
                    if (!await _mdeBuilder.ValidateEvent(request))
                    {
                        iconEntry.Text = null;
                        iconEntry.ErrorMessage = belnetor.Mde.Next.Resources.AppResources.ErrorInvalidInput;
                        iconEntry.HasError = true;
                        return;
                    }
                    else
                        iconEntry.HasError = false;
                }
            }
            finally
            {
                IsBusy = false;
                inSubmit = false;
            }
        });
        // Enter and leaving the field run the same check.
        iconEntry.SubmitCommand = iconEntry.UnfocusedCommand;
        // Types other than Text, Bool and String are numeric. They bind to IstwertNum with a
        // numeric keyboard; Int and Short get their own validators, and every other numeric type
        // gets the general NummericValidator.
        if (item.MerkmalItem.Type != (short)MerkmalTyp.Text &&
            item.MerkmalItem.Type != (short)MerkmalTyp.Bool &&
            item.MerkmalItem.Type != (short)MerkmalTyp.String)
        {
            iconEntry.SetBinding(IconedEntry.TextProperty, nameof(MdeBelegPositionReferenzChAnalyse.IstwertNum));
            iconEntry.Keyboard = Keyboard.Numeric;
            iconEntry.IsNummeric = true;
            if (item.MerkmalItem.Type == (int)MerkmalTyp.Int)
                iconEntry.ValidationRules.Add(new IntValidator());
            else if (item.MerkmalItem.Type == (int)MerkmalTyp.Short)
                iconEntry.ValidationRules.Add(new ShortValidator());
            else
                iconEntry.ValidationRules.Add(new NummericValidator());
        }
        else
        {
            // Text-like types keep the raw string in IstwertText.
            iconEntry.SetBinding(IconedEntry.TextProperty, nameof(MdeBelegPositionReferenzChAnalyse.IstwertText));
        }
        if (item.MerkmalItem.Nullable != -1)
            iconEntry.ValidationRules.Add(new NotNullValidator());
        // Must run after UnfocusedCommand is assigned, because AttachSearch moves that command to
        // SubmitCommand.
        AttachSearch(iconEntry, item);
        return iconEntry;
    }
    private void AttachSearch(IconedEntry entry, MdeBelegPositionReferenzChAnalyse field)
    {
        // ComboBoxMode 1 turns the entry into a pick list. ComboBoxSource is split on ';', so
        // "A;B;C" gives the three values A, B and C.
        if (field.MerkmalItem.ComboBoxMode == (short)1)
        {
            entry.RightIconVisible = true;
            entry.RightIconCode = "\ue8b6";
            string[] values = null;
            string template = null;
            values = field.MerkmalItem.ComboBoxSource.Split(';');

            if (!values.Any()) return;
            template = "SelectStringDataTemplate";
            // The template is read once, when the entry is built, and the as cast gives null if
            // the resource is not a DataTemplate.
            var dt = Application.Current.Resources[template] as DataTemplate;
            
            // Tapping the icon shows the values on a filterable list page and waits for the page
            // to close.
            entry.RightIconTappedCommand = new AsyncCommand(async () =>
            {
                var vmSelect = new ListViewWithFilterViewModel<string>(_navigation)
                {
                    Title = belnetor.Mde.Next.Resources.AppResources.CaptionSelectValue,
                    ItemTemplate = dt,
                    SearchCaption = belnetor.Mde.Next.Resources.AppResources.CaptionFilter,
                    GetDataFunction = async (int p, int ps) =>
                    {
                        // The page and page size arguments are ignored; every call returns the
                        // full list.
                        return await Task.FromResult(new Mde.Next.Data.SearchResult<string>()
                        {
                            TotalItems = values.Length,
                            Items = values
                        });

                    }
                };
                // Matches are found case-insensitively by substring, so the filter "b" matches
                // "Ab".
                vmSelect.FilterFunction = (string a) => a.ToUpper().Contains(vmSelect.Filter.ToUpper());
                vmSelect.ItemSelectedCommand = new AsyncCommand(async () =>
                {
                    // The selection page is popped before the result is set, so the awaiting code
                    // continues with this page back on top; a second tap is ignored.
                    if (vmSelect._itemSubmitted) return;
                    vmSelect._itemSubmitted = true;
                    await _navigation.PopAsync();
                    vmSelect.SetResult(vmSelect.SelectedObject);
                });
                await vmSelect.GetDataCommand.ExecuteAsync();
                await _navigation.PushAsync(new ListViewWithFilterPage(vmSelect));
                // A result that is not a string leaves the entry text as it was.
                if (await vmSelect.ClosedTask is not string res)
                    return;
                entry.Text = res;
                // Runs the moved check, so a picked value goes through the user input and submit
                // events just like typed text.
                entry.SubmitCommand?.Execute(null);
            });
            entry.SubmitCommand = entry.UnfocusedCommand;
            
            // From here on, leaving the field no longer runs the check; only Enter or a pick from
            // the list does.
            entry.UnfocusedCommand = null;
            // FormValid then rejects any text that is not one of the listed values.
            entry.ValidationRules.Add(new LimitToListValidator() { ValidValues = values.ToList() });
        }
    }
    /// <summary>
    /// Validates every control, so all errors show at once rather than only the first. Only
    /// IconedEntry and EntryDatePicker controls are checked; others, such as checkboxes, are
    /// skipped.
    /// </summary>
    private bool FormValid()
    {
        bool res = true;
        foreach (var entry in _genEntries.Values)
        {
            if (entry is IconedEntry X)
            {
                X.Validate();
                if (X.HasError) res = false;
            }
            if (entry is EntryDatePicker V)
            {
                V.Validate();
                if (V.HasError) res = false;
            }
        }
        return res;
    }
    /// <summary>
    /// Returning true marks the press as handled, so the page is popped here instead and ClosedTask
    /// completes with null; the PopAsync is not awaited.
    /// </summary>
    protected override bool OnBackButtonPressed()
    {
        // A back press after a submit or an earlier back is ignored.
        if (submitted) return true;
        submitted = true;
        _navigation.PopAsync();
        _taskCompletionSource.SetResult(null);
        return true;
    }
    private async Task Submit()
    {
        // Every Bool analysis value is given the negative sign at each submit, so a submit that
        // fails validation and is retried keeps it; for example a checked value of 1 goes to -1,
        // and stays -1 on the next attempt.
        int factor = -1;
        try
        {
            // Waiting here lets running field checks finish, so their last values are in the
            // analyses before validation.
            while (IsBusy)
                await Task.Delay(100);
            // A second submit after the first has passed validation is ignored, so it neither
            // sets the signs again nor pops again.
            if (submitted) return;
            if (_mdeAnalysen.Any(a => a.Type == (short)MerkmalTyp.Bool))
            {
                foreach (var item in _mdeAnalysen.Where(a => a.Type == (short)MerkmalTyp.Bool))
                {
                    // A null Bool value is treated as 0 before the sign is set, so an untouched
                    // checkbox is returned as 0 instead of null.
                    item.IstwertNum ??= 0;
                    item.IstwertNum = Math.Abs(item.IstwertNum.Value) * factor;
                }
            }
            // An invalid form leaves the page open with submitted still false, so the user can
            // correct the fields and submit again.
            if (!FormValid()) return;
            submitted = true;
            // The page is popped before the result is set, so the awaiting caller continues with
            // this page already removed.
            await _navigation.PopAsync();
            _taskCompletionSource.SetResult(_mdeAnalysen);
        }
        catch (Exception ex)
        {
            // The error is shown through a new view model on the page's own Navigation. If the
            // exception came before submitted was set, a later submit can try again.
            new MdeBaseViewModel(Navigation).ShowError(ex.Message);
        }
    }
    #endregion
}
