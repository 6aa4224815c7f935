/*
 * Builds the input controls for the user-defined fields of one document position and adds them to
 * a given StackLayout. InitUserFields first loads the field definitions for the document type,
 * class name and display mode. It then runs an init event for each matching field, which may
 * preset its value, and only after that calls InitFields to create a date picker, checkbox or text
 * entry per field, ordered by Sortierung and bound to the field's Value. The controls' commands
 * send user-input and submit events through the builder. The IsBusy flag, shared by all of them,
 * keeps those round-trips from overlapping. Text entries in combo-box mode 1 or 2 also get an icon
 * that opens a filterable selection page.
 */
using belnetor.Extensions.Data;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Data.Services;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.ViewModels;
using MvvmHelpers.Commands;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Views
{
    public class UserFieldsHelper
    {
        private readonly INavigation _navigation;
        public MdeBelegBuilderBase _mdeBuilder { get; }
        public MdeBelegPosition _mdeBelegPosition { get; }
        public UserDefinedFieldsCollection _userFields;
        private readonly string _className;
        /// <summary>
        /// Maps each lowercased field name to its control; Dictionary.Add throws if two shown
        /// definitions resolve to the same name, or if InitFields runs twice on one helper.
        /// </summary>
        private readonly Dictionary<string, object> _genEntries = new Dictionary<string, object>();

        public StackLayout _userStack { get; }
        public IEnumerable<MdeBelegartenUserFieldsItem> UserFields2Show { get; set; }
        /// <summary>
        /// Shared by every checkbox and text entry this helper creates; their commands poll it
        /// every 100 ms, so one control's event round-trip finishes before another's starts.
        /// </summary>
        private bool IsBusy = false;
        /// <summary>
        /// Only stores references; nothing is loaded or built until InitUserFields is awaited.
        /// </summary>
        public UserFieldsHelper(INavigation navigation, MdeBelegBuilderBase mdeBuilder, MdeBelegPosition mdeBelegPosition, string className, UserDefinedFieldsCollection userFields, StackLayout userStack)
        {
            _navigation = navigation;
            _mdeBuilder = mdeBuilder;
            _mdeBelegPosition = mdeBelegPosition;
            _userStack = userStack;
            _userFields = userFields;
            _className = className;
        }
        /// <summary>
        /// A null readOnly keeps each field's own Readonly flag; true or false overrides it on
        /// every created control.
        /// </summary>
        public async Task InitUserFields(UserFieldAnzeigeModus userFieldAnzeigeModus, bool? readOnly = null)
        {
            // Definitions are filtered by local connection, Mandant, the document type's
            // Kennzeichen, the class name and the display mode.
            UserFields2Show = MdeBelegartenData.GetDefinedUserFields(
                _mdeBuilder._settingsService.LocalConnection, null,
                _mdeBuilder._settingsService.Mandant,
                _mdeBuilder.MdeBelegart.Kennzeichen,
                _className, userFieldAnzeigeModus);
            // Passes each definition name to the collection's Contains trimmed and lowercased; if
            // none matches, no events run, InitFields is not called and the stack is left
            // untouched.
            if (!UserFields2Show.Any(a => _userFields.Contains(a.Field.Trim().ToLower()))) return;
            foreach (var item in UserFields2Show)
            {
                // Case-insensitive match without trimming, so a definition whose name carries
                // surrounding spaces is skipped here even if it passed the check above.
                var field = _userFields.FirstOrDefault(a => a.Field.ToLower() == item.Field.ToLower());
                if (field == null) continue;
                var initFieldRequest = _mdeBuilder._belegartenEventsService.GetRequest(_mdeBuilder, _mdeBelegPosition);
                // With class name "Position" and field "Farbe" the event name is the InitUserfield
                // name followed by ".Position.Farbe".
                initFieldRequest.EventName = $"{BelegartenInitFieldEvents.InitUserfield}.{_className}.{field.Field}";
                var responseInitField = await _mdeBuilder.ProcessInitFieldEvent(initFieldRequest);
                // A null or blank response leaves Value as it was; otherwise Value is set before
                // any control exists, so the bindings created later show the preset.
                if (responseInitField != null && !string.IsNullOrWhiteSpace(responseInitField.Input))
                    field.Value = responseInitField.Input;
            }
            // The init events are awaited one field at a time, and controls are built only after
            // all of them have returned.
            InitFields(readOnly);
        }

        private void InitFields(bool? readOnly)
        {
            // Each guard returns without adding controls; UserFields2Show must already be set by
            // InitUserFields, since the OrderBy below needs it.
            if (string.IsNullOrWhiteSpace(_className)) return;
            if (_userFields == null) return;
            if (_mdeBuilder == null) return;
            // Sortierung fixes the order of the new children, which are appended after anything
            // already in the stack.
            foreach (var mdeUserField in UserFields2Show.OrderBy(a => a.Sortierung))
            {
                var f = _userFields.FirstOrDefault(a => a.Field.ToLower() == mdeUserField.Field.ToLower());
                if (f == null) continue;
                // Date gets a date picker, Bool a checkbox, and every other type (String, Memo and
                // the numeric types) a text entry.
                if (f.Type == UserDefinedFieldTypEnum.Date)
                {
                    var e = GetDatePicker(f);
                    // Runs after the factory set IsReadonly from field.Readonly, so an explicit
                    // readOnly wins.
                    if (readOnly.HasValue) e.IsReadonly = readOnly.Value;
                    _genEntries.Add(f.Field.ToLower(), e);
                    _userStack.Children.Add(e);
                }
                else if (f.Type == UserDefinedFieldTypEnum.Bool)
                {
                    var e = GetCheckBox(f);
                    if (readOnly.HasValue) e.IsReadonly = readOnly.Value;
                    _genEntries.Add(f.Field.ToLower(), e);
                    _userStack.Children.Add(e);
                }
                else
                {
                    var e = GetEntry(f);
                    if (readOnly.HasValue) e.IsReadonly = readOnly.Value;
                    _genEntries.Add(f.Field.ToLower(), e);
                    _userStack.Children.Add(e);
                }
            }
        }

        private IconedEntryDatePicker GetDatePicker(UserDefinedField field)
        {
            // Fields that are not nullable get a trailing asterisk, e.g. "Farbe" becomes "Farbe*".
            var caption = (!field.Nullable) ? field.Description + "*" : field.Description;
            var entry = new IconedEntryDatePicker
            {
                Title = caption,
                HasFrame = true,
                MainFrameBorderColor = (Color)Application.Current.Resources["Blue"],
                ActiveBorderColor = (Color)Application.Current.Resources["BlueDarkest"]
            };
            // On submit, a user-input event runs first and may replace the date; a submit event
            // then follows with the date as it stands after that.
            entry.SubmitCommand = new AsyncCommand(async () =>
            {
                // aufrufen userinput        
                var uirequest = _mdeBuilder._belegartenEventsService.GetRequest(_mdeBuilder, _mdeBelegPosition);
                uirequest.EventName = $"{BelegartenUserInputEvents.UserInputUserfield}.{_className}.{field.Field}";
                // With no date chosen, GetValueOrDefault yields DateTime.MinValue, sent as
                // "01.01.0001".
                uirequest.Input = entry.Date.GetValueOrDefault().ToString("dd.MM.yyyy");
                var response = await _mdeBuilder.ProcessUserInputEvent(uirequest);
                // A day-first date, the form the request is sent in, is read as such; other forms
                // are parsed with the current culture.
                if (response != null && !string.IsNullOrWhiteSpace(response.Input) &&
                    (DateTime.TryParseExact(response.Input, "d.M.yyyy", CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, out DateTime resDate) || DateTime.TryParse(response.Input, out resDate)))
                    entry.Date = resDate;
                // Runs whether or not a response came back.
                MdeBelegPositionHelper.RefreshBezeichnungByRequest(response, _mdeBelegPosition, true);
                // aufrufen submitUserfield
                var request = _mdeBuilder._belegartenEventsService.GetRequest(BelegartenSubmitEvents.SubmitUserField, _mdeBuilder, _mdeBelegPosition);
                // The event name is the SubmitUserField base name with class and field appended,
                // e.g. base + ".Position.Farbe".
                request.EventName += $".{_className}.{field.Field}";
                // Date is read again here, so the submit carries a date changed by the user-input
                // response.
                request.Input = entry.Date.GetValueOrDefault().ToString("dd.MM.yyyy");
                // The validation result does not change the picker, unlike the checkbox and the
                // text entry.
                await _mdeBuilder.ValidateEvent(request);
            });
            entry.BindingContext = field;
            // Binds the picker's date to the field's Value, so the bound value is what
            // InitUserFields may have preset.
            entry.SetBinding(IconedEntryDatePicker.DateProperty, $"Value");
            if (!field.Nullable) entry.ValidationRules.Add(new NotNullValidator());
            entry.IsReadonly = field.Readonly;
            return entry;
        }

        private IconedCheckBox GetCheckBox(UserDefinedField field)
        {
            var caption = (!field.Nullable) ? field.Description + "*" : field.Description;
            var checkboxEntry = new IconedCheckBox
            {
                Text = caption,
                Checked = false,
                FrameBorderColor = (Color)Application.Current.Resources["Blue"]
            };
            // Sends Checked as "True" or "False" (bool.ToString) in a submit event; if validation
            // fails, Undo is called on the checkbox.
            checkboxEntry.CheckedChangedCommand = new AsyncCommand(async () =>
            {
                try
                {
                    while (IsBusy) await Task.Delay(100);
                    // Set only after the wait loop, so this command holds the flag until finally
                    // clears it.
                    IsBusy = true;
                    var request = _mdeBuilder._belegartenEventsService.GetRequest(BelegartenSubmitEvents.SubmitUserField, _mdeBuilder, _mdeBelegPosition);
                    request.EventName += $".{_className}.{field.Field}";
                    request.Input = checkboxEntry.Checked.ToString();
                    if (!await _mdeBuilder.ValidateEvent(request))
                    {
                        checkboxEntry.Undo();
                        return;
                    }
                }
                finally
                {
                    // Runs on the early return and on exceptions alike, so other controls waiting
                    // on IsBusy are not held forever.
                    IsBusy = false;
                }
            });
            checkboxEntry.BindingContext = field;
            checkboxEntry.SetBinding(IconedCheckBox.CheckedProperty, $"Value");
            checkboxEntry.IsReadonly = field.Readonly;
            return checkboxEntry;
        }

        private IconedEntry GetEntry(UserDefinedField field)
        {
            var caption = (!field.Nullable) ? field.Description + "*" : field.Description;
            var iconEntry = new IconedEntry
            {
                Title = caption,
                HasFrame = true,
                MainFrameBorderColor = (Color)Application.Current.Resources["Blue"],
                ActiveBorderColor = (Color)Application.Current.Resources["BlueDarkest"],
            };
            // Each entry has its own flag, so events of one entry do not skip those of another.
            var inSubmit = false;
            iconEntry.UnfocusedCommand = new AsyncCommand(async () =>
            {
                // The same command serves focus loss and Enter, so a second trigger while this
                // entry's run is in progress returns at once.
                if (inSubmit) return;
                inSubmit = true;
                while (IsBusy) await Task.Delay(100);
                // Set only after the wait loop, so this command holds the flag until finally
                // clears it.
                IsBusy = true;
                try
                {
                    // A copy of the current culture with no group separator is used for every
                    // decimal formatted in this command.
                    var ci = (CultureInfo)CultureInfo.CurrentCulture.Clone();
                    ci.NumberFormat.NumberGroupSeparator = "";
                    if (!string.IsNullOrWhiteSpace(iconEntry.Text) && field.Type == UserDefinedFieldTypEnum.Decimal)
                    {
                        // Parses with the current culture; text that does not parse leaves result
                        // at 0, so "abc" becomes "0".
                        decimal.TryParse(iconEntry.Text, out decimal result);
                        iconEntry.Text = result.ToString(ci);
                    }
                    // aufrufen userinput        
                    var userInputRequest = _mdeBuilder._belegartenEventsService.GetRequest(_mdeBuilder, _mdeBelegPosition);
                    userInputRequest.EventName = $"{BelegartenUserInputEvents.UserInputUserfield}.{_className}.{field.Field}";
                    // String.ToString(provider) returns the same text, so both branches send the
                    // entry text as it now reads.
                    userInputRequest.Input = (field.Type == UserDefinedFieldTypEnum.Decimal) ? iconEntry.Text?.ToString(ci) : iconEntry.Text;
                    var response = await _mdeBuilder.ProcessUserInputEvent(userInputRequest);
                    if (response != null && !string.IsNullOrWhiteSpace(response.Input))
                    {
                        if (field.Type == UserDefinedFieldTypEnum.Decimal)
                        {
                            // The response is parsed the same way: an unparsable reply turns the
                            // text into "0".
                            decimal.TryParse(response.Input, out decimal result);
                            iconEntry.Text = result.ToString(ci);
                        }
                        else
                            iconEntry.Text = response.Input;
                    }
                    // Runs whether or not a response came back.
                    MdeBelegPositionHelper.RefreshBezeichnungByRequest(response, _mdeBelegPosition, true);
                    // Empty text ends here without a submit event and leaves HasError as it was;
                    // finally still clears both flags.
                    if (string.IsNullOrEmpty(iconEntry.Text)) return;
                    // aufrufen submitUserfield
                    var userSubmitRequest = _mdeBuilder._belegartenEventsService.GetRequest(BelegartenSubmitEvents.SubmitUserField, _mdeBuilder, _mdeBelegPosition);
                    userSubmitRequest.EventName += $".{_className}.{field.Field}";
                    userSubmitRequest.Input = iconEntry.Text;
                    // A failed validation clears the text and shows the invalid-input message;
                    // success clears any earlier error.
                    if (!await _mdeBuilder.ValidateEvent(userSubmitRequest))
                    {
                        iconEntry.Text = null;
                        iconEntry.ErrorMessage = AppResources.ErrorInvalidInput;
                        iconEntry.HasError = true;
                        return;
                    }
                    iconEntry.HasError = false;
                }
                finally
                {
                    IsBusy = false;
                    inSubmit = false;
                }
            });
            // Enter and focus loss share one command, so the same user-input and submit sequence
            // runs for both.
            iconEntry.SubmitCommand = iconEntry.UnfocusedCommand;
            iconEntry.BindingContext = field;
            iconEntry.SetBinding(IconedEntry.TextProperty, $"Value");
            // Every type except String, Bool and Memo gets a numeric keyboard and one type
            // validator: Short gets ShortValidator, Int gets IntValidator and the rest get
            // NummericValidator.
            if (field.Type != UserDefinedFieldTypEnum.String
                && field.Type != UserDefinedFieldTypEnum.Bool
                && field.Type != UserDefinedFieldTypEnum.Memo)
            {
                iconEntry.Keyboard = Keyboard.Numeric;
                iconEntry.IsNummeric = true;
                if (field.Type == UserDefinedFieldTypEnum.Short)
                    iconEntry.ValidationRules.Add(new ShortValidator());
                else if (field.Type == UserDefinedFieldTypEnum.Int
                    || field.Type == UserDefinedFieldTypEnum.Short)
                    iconEntry.ValidationRules.Add(new IntValidator());
                else
                    iconEntry.ValidationRules.Add(new NummericValidator());
            }
            // Added after any type validator, so a required numeric field carries both rules.
            if (!field.Nullable) iconEntry.ValidationRules.Add(new NotNullValidator());
            // Set before AttachSearch and before any override InitFields applies.
            iconEntry.IsReadonly = field.Readonly;
            // For combo-box fields, AttachSearch rewires the commands set above.
            AttachSearch(iconEntry, field);
            return iconEntry;
        }

        /// <summary>
        /// Mode 1 takes its choices from the field's semicolon-separated ComboBoxSource and mode 2
        /// from group values in the local database; any other mode returns with the entry
        /// unchanged.
        /// </summary>
        private void AttachSearch(IconedEntry entry, UserDefinedField field)
        {
            if (field.ComboBoxMode != 1 && field.ComboBoxMode != 2) return;
            entry.RightIconVisible = true;
            entry.RightIconCode = "\uE8B6";
            string[] values = null;
            IEnumerable<GruppenItem> gruppen = null;
            string dtKey = null;
            if (field.ComboBoxMode == 1)
            {
                // "A;B" splits to ["A","B"], and an empty source splits to a single empty string.
                values = field.ComboBoxSource.Split(';');
                if (!values.Any()) return;
                dtKey = "SelectStringDataTemplate";
            }
            if (field.ComboBoxMode == 2)
            {
                var settingsService = _mdeBuilder._settingsService;
                gruppen = GruppenData.GetGruppenValues(
                    settingsService.LocalConnection, null,
                    settingsService.Mandant,
                    _className,
                    field.Field,
                    _mdeBuilder.MdeBelegart.Kennzeichen);
                dtKey = "SelectGruppenItemDataTemplate";
                if (!gruppen.Any()) return;
            }
            // The template is looked up by key in the application resources; the `as` cast leaves
            // dt null if the resource is not a DataTemplate.
            var dt = Application.Current.Resources[dtKey] as DataTemplate;
            if (field.ComboBoxMode == 1)
            {
                // A tap builds a list view model over the fixed values, loads them, pushes the
                // page and waits on ClosedTask for the selection.
                entry.RightIconTappedCommand = new AsyncCommand(async () =>
                 {
                     var vm = new ListViewWithFilterViewModel<string>(_navigation)
                     {
                         Title = AppResources.CaptionSelectValue,
                         ItemTemplate = dt,
                         GetDataFunction = async (p, ps) => await Task.FromResult(
                             new SearchResult<string>()
                             {
                                 TotalItems = values.Count(),
                                 Items = values
                             }),
                         SearchCaption = AppResources.CaptionFilter
                     };
                     // Case-insensitive: both the value and the filter are upper-cased before
                     // Contains.
                     vm.FilterFunction = (a) => a.ToUpper().Contains(vm.Filter.ToUpper());
                     vm.ItemSelectedCommand = new AsyncCommand(async () =>
                     {
                         // The list page is popped before the result is set, so the code awaiting
                         // ClosedTask runs after the page is gone; a second tap is ignored.
                         if (vm._itemSubmitted) return;
                         vm._itemSubmitted = true;
                         await _navigation.PopAsync();
                         vm.SetResult(vm.SelectedObject);
                     });
                     await vm.GetDataCommand.ExecuteAsync();
                     await _navigation.PushAsync(new ListViewWithFilterPage(vm));
                     var result = (string)await vm.ClosedTask;
                     // A null result leaves the text as it was and sends no events.
                     if (result == null) return;
                     entry.Text = result;
                     // SubmitCommand is by then the former UnfocusedCommand, swapped in below
                     // before any tap can happen, so a pick runs the full user-input and submit
                     // sequence.
                     entry.SubmitCommand?.Execute(null);
                 });
                entry.SubmitCommand = entry.UnfocusedCommand;
                // After this swap, losing focus no longer submits; only Enter or a selection does.
                entry.UnfocusedCommand = null;
                // Limits typed input to the split values; in mode 2 the limit is the list of group
                // codes.
                entry.ValidationRules.Add(new LimitToListValidator() { ValidValues = values.ToList() });
            }
            if (field.ComboBoxMode == 2)
            {
                entry.RightIconTappedCommand = new AsyncCommand(async () =>
                {
                    var vm = new ListViewWithFilterViewModel<GruppenItem>(_navigation)
                    {
                        Title = AppResources.CaptionSelectValue,
                        ItemTemplate = dt,
                        GetDataFunction = async (p, ps) => await Task.FromResult(
                            new SearchResult<GruppenItem>()
                            {
                                TotalItems = gruppen.Count(),
                                Items = gruppen
                            }),
                        SearchCaption = AppResources.CaptionFilter
                    };
                    // A group matches when its code or its description contains the filter,
                    // ignoring case.
                    vm.FilterFunction = (GruppenItem a) => a.Gruppe.ToUpper().Contains(vm.Filter.ToUpper()) || a.Bezeichnung.ToUpper().Contains(vm.Filter.ToUpper()); ;
                    vm.ItemSelectedCommand = new AsyncCommand(async () =>
                    {
                        if (vm._itemSubmitted) return;
                        vm._itemSubmitted = true;
                        // The list page is popped before the result is set, and a second tap is
                        // ignored.
                        await _navigation.PopAsync();
                        vm.SetResult(vm.SelectedObject);
                    });
                    await vm.GetDataCommand.ExecuteAsync();
                    await _navigation.PushAsync(new ListViewWithFilterPage(vm));
                    var result = (GruppenItem)await vm.ClosedTask;
                    if (result == null) return;
                    // The entry takes the group code, not its description, matching the codes the
                    // validator below accepts.
                    entry.Text = result.Gruppe;
                    entry.SubmitCommand?.Execute(null);
                });
                entry.SubmitCommand = entry.UnfocusedCommand;
                entry.UnfocusedCommand = null;
                entry.ValidationRules.Add(new LimitToListValidator() { ValidValues = gruppen.Select(a => a.Gruppe).ToList() });
                // In mode 2, IsReadonly is set again from the field; an explicit readOnly passed
                // to InitFields still overrides it afterwards.
                entry.IsReadonly = field.Readonly;
            }
        }
    }
}
