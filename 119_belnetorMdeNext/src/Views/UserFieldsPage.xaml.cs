/*
 * Builds a data-entry form for one class's user-defined fields and reports through ClosedTask
 * whether the user confirmed it. At construction, each configured field that exists in the
 * supplied collection gets a control chosen by its type, and each control is bound to that field's
 * Value. Text and date controls send a user-input event that may rewrite the value and then a
 * per-field submit event to validate it. Checkboxes send only the submit event. The shared IsBusy
 * flag makes these round-trips run one at a time. Submit checks every control, sends the whole
 * collection, pops the page and completes ClosedTask with true, and the back button completes it
 * with false.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using belnetor.Extensions.Data;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Data.Services;
using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using MvvmHelpers.Commands;
using Rg.Plugins.Popup.Extensions;
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class UserFieldsPage : AndroidBackButtonContentPage
    {
        private readonly string _className;
        private readonly UserDefinedFieldsCollection _userFields;
        private readonly MdeBelegBuilderBase _mdeBuilder;
        private readonly MdeBelegPosition _mdePos;
        /// <summary>
        /// Completed once: true from Submit, false from a back press. The submitted flag keeps a
        /// second SetResult from throwing InvalidOperationException on the already completed task.
        /// </summary>
        internal TaskCompletionSource<object> _taskCompletionSource = new TaskCompletionSource<object>();
        /// <summary>
        /// Maps each lower-cased field name to its control. Add throws if two configured items name
        /// the same field in any casing. The validation and focus helpers walk the Values in
        /// enumeration order.
        /// </summary>
        private readonly Dictionary<string, object> _genEntries = new Dictionary<string, object>();
        public string TitleCaption { get; set; }
        public string Subtitle { get; set; }

        /// <summary>
        /// A missing MdeUser makes the comparison null == 0, which is false, so the controls align
        /// to the start just as for any Handmodus other than 0.
        /// </summary>
        public LayoutOptions MdeUserHandMode => _mdeBuilder._settingsService.MdeUser?.Handmodus == 0
            ? LayoutOptions.EndAndExpand
            : LayoutOptions.StartAndExpand;

        public Task<object> ClosedTask => _taskCompletionSource?.Task;
        private ICommand _submitCommand;

        public ICommand SubmitCommand
        {
            get => _submitCommand;
            set
            {
                _submitCommand = value;
                OnPropertyChanged(nameof(SubmitCommand));
            }
        }

        /// <summary>
        /// Leaves the form empty if the class name, the field collection or the builder is missing.
        /// Configured items are matched to collection fields case-insensitively, and items with no
        /// match are skipped. Dates get a date picker, Bool gets a checkbox and every other type
        /// gets a text entry.
        /// </summary>
        private void InitFields(IEnumerable<MdeBelegartenUserFieldsItem> userFields)
        {
            if (string.IsNullOrWhiteSpace(_className)) return;
            if (_userFields == null) return;
            if (_mdeBuilder == null) return;

            foreach (var mdeUserField in userFields.OrderBy(a => a.Sortierung))
            {
                var field =
                    _userFields.FirstOrDefault(a => a.Field.ToLower() == mdeUserField.Field.ToLower());
                if (field is null) continue;
                if (field.Type == UserDefinedFieldTypEnum.Datum)
                {
                    var entry = GetDatePicker(field);
                    _genEntries.Add(field.Field.ToLower(), entry);
                    UserStack.Children.Add(entry);
                    continue;
                }

                if (field.Type == UserDefinedFieldTypEnum.Bool)
                {
                    var checkboxEntry = GetCheckBox(field);
                    _genEntries.Add(field.Field.ToLower(), checkboxEntry);
                    UserStack.Children.Add(checkboxEntry);
                    continue;
                }

                var iconEntry = GetEntry(field);
                _genEntries.Add(field.Field.ToLower(), iconEntry);
                UserStack.Children.Add(iconEntry);
            }
        }

        private IconedEntryDatePicker GetDatePicker(UserDefinedField field)
        {
            // A trailing "*" marks a required field. GetEntry2Focus reads it from entry titles to
            // choose the first field to focus.
            var caption = field.Nullable ? field.Description : field.Description + "*";
            var entry = new IconedEntryDatePicker
            {
                Title = caption,
                HasFrame = true,
                MainFrameBorderColor = (Color) Xamarin.Forms.Application.Current.Resources["Blue"],
                ActiveBorderColor = (Color) Xamarin.Forms.Application.Current.Resources["BlueDarkest"]
            };

            // Polls IsBusy every 100 ms so that the round-trip of another control finishes first.
            // A null Date is sent as the default DateTime, because GetValueOrDefault is used
            // before formatting.
            entry.SubmitCommand = new AsyncCommand(async () =>
            {
                while (IsBusy) await Task.Delay(100);
                IsBusy = true;
                try
                {
                    var uirequest = _mdeBuilder._belegartenEventsService.GetRequest(_mdeBuilder, _mdePos);
                    uirequest.EventName =
                        $"{BelegartenUserInputEvents.UserInputUserfield}.{_className}.{field.Field}";
                    uirequest.Input = entry.Date.GetValueOrDefault().ToString("dd.MM.yyyy");
                    var response = await _mdeBuilder.ProcessUserInputEvent(uirequest);
                    // A day-first response, the form the request is sent in, is read as such; other
                    // forms are parsed with the current culture. An empty or unparsable response
                    // keeps the picked date.
                    if (response != null && !string.IsNullOrWhiteSpace(response.Input) &&
                        (DateTime.TryParseExact(response.Input, "d.M.yyyy", CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, out var resDate) || DateTime.TryParse(response.Input, out resDate)))
                    {
                        entry.Date = resDate;
                    }

                    // The second request sends the date as it stands after the user-input reply,
                    // so the server validates the value the picker now shows.
                    var request = _mdeBuilder._belegartenEventsService.GetRequest(
                        BelegartenSubmitEvents.SubmitUserField, _mdeBuilder, _mdePos);
                    request.EventName = $"{request.EventName}.{_className}.{field.Field}";
                    request.Input = entry.Date.GetValueOrDefault().ToString("dd.MM.yyyy");
                    await _mdeBuilder.ValidateEvent(request);
                }
                finally
                {
                    IsBusy = false;
                }
            });

            entry.BindingContext = field;
            // Binding Date to the field's Value keeps the picker and the collection in step, so
            // the clone made in Submit carries the picked date.
            entry.SetBinding(IconedEntryDatePicker.DateProperty, "Value");
            // The NotNullValidator only runs when FormValid calls Validate, so an empty required
            // date blocks Submit but not the per-field events.
            if (!field.Nullable) entry.ValidationRules.Add(new NotNullValidator());
            return entry;
        }

        private IconedCheckBox GetCheckBox(UserDefinedField field)
        {
            var caption = field.Nullable ? field.Description : field.Description + "*";
            var checkboxEntry = new IconedCheckBox()
            {
                Text = caption,
                Checked = false,
                FrameBorderColor = (Color)Xamarin.Forms.Application.Current.Resources["Blue"]
            };

            // Unlike the text and date controls, a checkbox skips the user-input event and goes
            // straight to validation. Its input is Boolean.ToString, so the server receives "True"
            // or "False".
            checkboxEntry.CheckedChangedCommand = new AsyncCommand(async () =>
            {
                try
                {
                    while (IsBusy) await Task.Delay(100);
                    IsBusy = true;
                    var request = _mdeBuilder._belegartenEventsService.GetRequest(
                        BelegartenSubmitEvents.SubmitUserField, _mdeBuilder, _mdePos);
                    request.EventName = $"{request.EventName}.{_className}.{field.Field}";
                    request.Input = checkboxEntry.Checked.ToString();
                    if (!await _mdeBuilder.ValidateEvent(request))
                    {
                        // if not a allowed - revert checked state!
                        checkboxEntry.Undo();
                        return;
                    }
                }
                finally
                {
                    IsBusy = false;
                }
            });

            // No validator is added, and FormValid does not inspect IconedCheckBox, so a checkbox
            // never blocks Submit.
            checkboxEntry.BindingContext = field;
            checkboxEntry.SetBinding(IconedCheckBox.CheckedProperty, "Value");
            return checkboxEntry;
        }

        /// <summary>
        /// Adds a pick-list button to a text entry. Mode 1 takes its choices from a
        /// semicolon-separated ComboBoxSource, so "A;B;C" gives three values. Mode 2 reads group
        /// rows from the local database for this class, field and document type. Any other mode
        /// leaves the entry as plain text.
        /// </summary>
        private void AttachSearch(IconedEntry entry, UserDefinedField field)
        {
            if (field.ComboBoxMode != 1 && field.ComboBoxMode != 2) return;
            entry.RightIconVisible = true;
            entry.RightIconCode = "\ue8b6";

            string[] values = null;
            IEnumerable<GruppenItem> gruppen = null;

            string dataTemplateName = null;
            if (field.ComboBoxMode == 1)
            {
                values = field.ComboBoxSource.Split(';');
                if (!values.Any()) return;

                dataTemplateName = "SelectStringDataTemplate";
            }

            if (field.ComboBoxMode == 2)
            {
                // The settings service supplies the local connection and the Mandant value that
                // GruppenData.GetGruppenValues takes as arguments.
                var settings = Startup.ServiceProvider.GetService<ISettingsService>();
                gruppen = GruppenData.GetGruppenValues(settings.LocalConnection,
                    null,
                    settings.Mandant,
                    _className,
                    field.Field,
                    _mdeBuilder.MdeBelegart.Kennzeichen);

                dataTemplateName = "SelectGruppenItemDataTemplate";
                // With no group rows the method stops here, so the entry keeps its search icon but
                // gets no tap command and no list validator.
                if (!gruppen.Any()) return;
            }

            // Both modes look up a named DataTemplate from the application resources to render the
            // list rows. The lookup gives null if the resource is not a DataTemplate.
            var dt = Application.Current.Resources[dataTemplateName] as DataTemplate;
            if (field.ComboBoxMode == 1)
            {
                // A tap pushes a filterable list page and awaits its result. A chosen value is
                // written into the entry, and the entry's SubmitCommand runs so the pick goes
                // through the same user-input and validation round-trip as typed text. Closing the
                // list without a choice leaves the entry unchanged.
                entry.RightIconTappedCommand = new AsyncCommand(async () =>
                {
                    var vm = new ListViewWithFilterViewModel<string>(Navigation)
                    {
                        Title = AppResources.CaptionSelectValue,
                        ItemTemplate = dt,
                        SearchCaption = AppResources.CaptionFilter,
                        GetDataFunction = async (p, ps) =>
                            await Task.FromResult(new SearchResult<string>
                                {TotalItems = values.Length, Items = values})
                    };

                    // Case-insensitive substring match, done by upper-casing both sides. The
                    // filter "ab" matches "xAby".
                    vm.FilterFunction = a => a.ToUpper().Contains(vm.Filter.ToUpper());
                    vm.ItemSelectedCommand = new AsyncCommand(async () =>
                    {
                        // The picker page is popped before the result is set, so code awaiting
                        // ClosedTask resumes with the list page already gone; a second tap is
                        // ignored.
                        if (vm._itemSubmitted) return;
                        vm._itemSubmitted = true;
                        await Navigation.PopAsync();
                        vm.SetResult(vm.SelectedObject);
                    });

                    await vm.GetDataCommand.ExecuteAsync();
                    await Navigation.PushAsync(new ListViewWithFilterPage(vm));
                    var res = await vm.ClosedTask;
                    var value = (string)res;
                    if (value != null)
                    {
                        entry.Text = value;
                        entry.SubmitCommand?.Execute(null);
                    }
                });

                // GetEntry has already made SubmitCommand and UnfocusedCommand the same command.
                // Clearing UnfocusedCommand means that in list mode only the return key or a pick
                // from the list triggers the round-trip, not losing focus.
                entry.SubmitCommand = entry.UnfocusedCommand;
                entry.UnfocusedCommand = null;
                // Typed text must be one of the listed values before FormValid accepts the form.
                entry.ValidationRules.Add(new LimitToListValidator()
                {
                    ValidValues = values.ToList()
                });
            }

            if (field.ComboBoxMode == 2)
            {
                entry.RightIconTappedCommand = new AsyncCommand(async () =>
                {
                    var vm = new ListViewWithFilterViewModel<GruppenItem>(Navigation)
                    {
                        Title = AppResources.CaptionSelectValue,
                        ItemTemplate = dt,
                        SearchCaption = AppResources.CaptionFilter,
                        GetDataFunction = async (p, ps) =>
                            await Task.FromResult(new SearchResult<GruppenItem>
                                {TotalItems = gruppen.Count(), Items = gruppen})
                    };

                    // A row matches when either its group code or its description contains the
                    // filter text, ignoring case.
                    vm.FilterFunction = a => a.Gruppe.ToUpper().Contains(vm.Filter.ToUpper())
                                             || a.Bezeichnung.ToUpper().Contains(vm.Filter.ToUpper());

                    vm.ItemSelectedCommand = new AsyncCommand(async () =>
                    {
                        if (vm._itemSubmitted) return;
                        vm._itemSubmitted = true;
                        await Navigation.PopAsync();
                        vm.SetResult(vm.SelectedObject);
                    });

                    await vm.GetDataCommand.ExecuteAsync();
                    await Navigation.PushAsync(new ListViewWithFilterPage(vm));
                    var res = await vm.ClosedTask;
                    var gi = (GruppenItem)res;
                    if (gi != null)
                    {
                        // The entry stores the group code, not the description, which is also what
                        // the list validator below accepts.
                        entry.Text = gi.Gruppe;
                        entry.SubmitCommand?.Execute(null);
                    }
                });

                entry.SubmitCommand = entry.UnfocusedCommand;
                entry.UnfocusedCommand = null;
                entry.ValidationRules.Add(new LimitToListValidator()
                {
                    ValidValues = gruppen.Select(a => a.Gruppe).ToList()
                });
            }
        }

        /// <summary>
        /// Builds a text entry. One command handles both return and focus loss: it sends the
        /// user-input event, may take over the server's reply, and then validates the result with a
        /// per-field submit event. Numeric field types get a numeric keyboard and a type-specific
        /// validator.
        /// </summary>
        private IconedEntry GetEntry(UserDefinedField field)
        {
            var caption = field.Nullable ? field.Description : field.Description + "*";
            
            var iconEntry = new IconedEntry
            {
                Title = caption,
                HasFrame = true,
                MainFrameBorderColor = (Color) Xamarin.Forms.Application.Current.Resources["Blue"],
                ActiveBorderColor = (Color) Xamarin.Forms.Application.Current.Resources["BlueDarkest"]
            };

            // Captured by the command's closure, so each entry has its own flag.
            var inSubmit = false;
            iconEntry.UnfocusedCommand = new AsyncCommand(async () =>
            {
                // SubmitCommand and UnfocusedCommand are the same command, so pressing return and
                // then losing focus would run it twice. The flag drops the second call. It is
                // per entry, so a call from another entry waits on IsBusy instead.
                if (inSubmit) return;
                inSubmit = true;
                while (IsBusy) await Task.Delay(100);
                IsBusy = true;
                
                try
                {
                    var userInputRequest = _mdeBuilder._belegartenEventsService.GetRequest(_mdeBuilder, _mdePos);
                    userInputRequest.EventName =
                        $"{BelegartenUserInputEvents.UserInputUserfield}.{_className}.{field.Field}";
                    userInputRequest.Input = iconEntry.Text;
                    var response = await _mdeBuilder.ProcessUserInputEvent(userInputRequest);
                    // A non-blank reply replaces the typed text. A blank or missing reply keeps
                    // what the user typed.
                    if (response != null && !string.IsNullOrWhiteSpace(response.Input)) iconEntry.Text = response.Input;

                    // An empty entry skips the submit event. Leaving a required field empty is
                    // caught later by its NotNullValidator in FormValid. The finally block still
                    // clears both flags on this early return.
                    if (string.IsNullOrEmpty(iconEntry.Text)) return;
                    var userSubmitRequest = _mdeBuilder._belegartenEventsService.GetRequest(
                        BelegartenSubmitEvents.SubmitUserField, _mdeBuilder, _mdePos);
                    userSubmitRequest.EventName = $"{userSubmitRequest.EventName}.{_className}.{field.Field}";
                    userSubmitRequest.Input = iconEntry.Text;
                    if (!await _mdeBuilder.ValidateEvent(userSubmitRequest))
                    {
                        // On rejection the text is cleared and the entry shows an error instead of
                        // keeping the rejected value.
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

            iconEntry.SubmitCommand = iconEntry.UnfocusedCommand;
            iconEntry.BindingContext = field;
            iconEntry.SetBinding(IconedEntry.TextProperty, "Value");

            // Text, Bool and Byte keep the default keyboard. SmallInt is checked with
            // ShortValidator, Int with IntValidator, and every other remaining type with
            // NummericValidator.
            if (field.Type != UserDefinedFieldTypEnum.Text && field.Type != UserDefinedFieldTypEnum.Bool &&
                field.Type != UserDefinedFieldTypEnum.Byte)
            {
                iconEntry.Keyboard = Keyboard.Numeric;
                iconEntry.IsNummeric = true;
                if (field.Type == UserDefinedFieldTypEnum.SmallInt)
                    iconEntry.ValidationRules.Add(new ShortValidator());
                else if (field.Type == UserDefinedFieldTypEnum.Int || field.Type == UserDefinedFieldTypEnum.SmallInt)
                    iconEntry.ValidationRules.Add(new IntValidator());
                else
                    iconEntry.ValidationRules.Add(new NummericValidator());
            }

            if (!field.Nullable) iconEntry.ValidationRules.Add(new NotNullValidator());
            // Must run after SubmitCommand is assigned above, because in list mode AttachSearch
            // moves the command over from UnfocusedCommand.
            AttachSearch(iconEntry, field);
            
            return iconEntry;
        }

        /// <summary>
        /// Waits for any running field round-trip, then checks all controls. It sends a clone of
        /// the whole field collection for server validation and, only if that passes, closes the
        /// page with result true.
        /// </summary>
        private async Task Submit()
        {
            while (IsBusy) await Task.Delay(100);

            if (!FormValid()) return;
            var request = _mdeBuilder._belegartenEventsService.GetRequest(
                BelegartenSubmitEvents.SubmitUserFields, _mdeBuilder, _mdePos);
            
            // The request carries a copy, so later binding updates to the live collection do not
            // change what was sent.
            request.UserDefinedFields = _userFields.Clone();
            
            request.EventName = $"{request.EventName}.{_className}";
            if (!await _mdeBuilder.ValidateEvent(request)) return;
            // The flag is shared with OnBackButtonPressed, so after either one has closed the page
            // the other does nothing.
            if (submitted) return;
            submitted = true;
            // Popping before SetResult means the caller awaiting ClosedTask resumes with this page
            // already off the stack.
            await Navigation.PopAsync();
            _taskCompletionSource.SetResult(true);
        }

        /// <summary>
        /// Calls Validate on every text entry and date picker, without stopping at the first
        /// failure, so all invalid fields show their errors at once. Returns false if any has an
        /// error.
        /// </summary>
        private bool FormValid()
        {
            var valid = true;
            foreach (var entry in _genEntries.Values)
            {
                if (entry is IconedEntry ent)
                {
                    ent.Validate();
                    if (ent.HasError) valid = false;
                }

                if (entry is EntryDatePicker entDate)
                {
                    entDate.Validate();
                    if (entDate.HasError) valid = false;
                }
            }

            return valid;
        }

        /// <summary>
        /// Stays 0 until the first focus on appearing has been set. After that, SetFocus(null)
        /// returns at once, so coming back from the pick-list page does not move focus again.
        /// </summary>
        private int _focusCounter = 0;

        /// <summary>
        /// Returns the first control whose entry title ends with "*". For a date picker the title
        /// comes from its inner Entry, and checkboxes are passed over. If no title ends with "*",
        /// it returns the first control of any kind.
        /// </summary>
        private object GetEntry2Focus()
        {
            foreach (var item in _genEntries.Values) // first try to focus on entries with required fields
            {
                IconedEntry itemEntry = null;
                var item1 = item as IconedEntry;
                if (item1 != null) itemEntry = item1;
                else
                {
                    var itemDatePicker = item as IconedEntryDatePicker;
                    if (itemDatePicker != null) itemEntry = itemDatePicker.Entry;
                }

                if (itemEntry != null && itemEntry.Title.EndsWith("*"))
                    return item;
            }

            return _genEntries.Values.FirstOrDefault(); // get first entry if no required entry could be found
        }

        /// <summary>
        /// Finds the given control by reference and returns the one after it, wrapping round to the
        /// first. With controls A, B and C, B gives C, and C or an unknown control gives A. A null
        /// argument falls back to the required-field search.
        /// </summary>
        private object GetNextEntry2Focus(object entry)
        {
            if (entry == null) return GetEntry2Focus();
            
            var counter = 0;
            var entryList = _genEntries.Values.ToList();
            foreach (var ent in entryList)
            {
                if (ent == entry && entryList.Count > counter + 1)
                    return entryList[counter + 1];
                counter++;
            }

            return _genEntries.Values.FirstOrDefault();
        }

        private async Task SetFocus(object entry)
        {
            // Once the first focus has been set, a null request is ignored.
            if (_focusCounter > 0 && entry == null) return;
            var entry2Focus = GetNextEntry2Focus(entry);

            if (entry2Focus == null) return;
            IconedEntry iconedEntry = null;
            var item = entry2Focus as IconedEntry;
            if (item != null) iconedEntry = item;
            var itemDatePicker = entry2Focus as IconedEntryDatePicker;
            if (itemDatePicker != null) iconedEntry = itemDatePicker.Entry;
            // A checkbox cannot take focus here, so a form whose chosen control is a checkbox gets
            // no initial focus.
            if (iconedEntry == null) return;

            iconedEntry.Focus();
            // The short delay lets the focus take hold before the text is selected on the main
            // thread.
            await Task.Delay(100);
            this.Dispatcher.BeginInvokeOnMainThread(() =>
            {
                // Placing the cursor at 0 and selecting the whole text means typing replaces the
                // existing value.
                iconedEntry.entryElement.CursorPosition = 0;
                if (!string.IsNullOrWhiteSpace(iconedEntry.entryElement.Text))
                    iconedEntry.entryElement.SelectionLength = iconedEntry.entryElement.Text.Length;
            });

            // Counts only the first focus triggered by appearing, which turns on the guard above.
            if (entry == null && _focusCounter == 0) _focusCounter++;
        }

        protected override bool OnBackButtonPressed()
        {
            // The result is set without waiting for the pop to finish. Returning true consumes the
            // back press so the platform does not navigate again. A back press after a submit or an
            // earlier back is ignored.
            if (submitted) return true;
            submitted = true;
            // Not awaited, so the page may still be leaving the stack when the caller awaiting
            // ClosedTask resumes.
            base.Navigation.PopAsync();
            _taskCompletionSource.SetResult(false);
            return true;
        }

        /// <summary>
        /// Set by whichever of Submit or the back handler closes the page first.
        /// </summary>
        private bool submitted;

        public UserFieldsPage(MdeBelegBuilderBase mdeBuilder, string className, UserDefinedFieldsCollection userFields,
            IEnumerable<MdeBelegartenUserFieldsItem> userFieldsDefined, MdeBelegPosition mdePos,
            string titleCaption, string subTitle)
        {
            // The fields must be set before InitFields, which returns early when the class name,
            // the collection or the builder is missing.
            TitleCaption = titleCaption;
            Subtitle = subTitle;
            _className = className;
            _userFields = userFields;
            _mdeBuilder = mdeBuilder;
            _mdePos = mdePos;

            // InitializeComponent creates UserStack, which InitFields fills, so it has to run
            // first.
            InitializeComponent();
            InitFields(userFieldsDefined);
            SubmitCommand = new AsyncCommand(Submit);
            // When the base page overrides the back button, its custom action also goes through
            // OnBackButtonPressed, so that path completes ClosedTask with false too.
            if (EnableBackButtonOverride) CustomBackButtonAction = new Action(() => OnBackButtonPressed());
        }

        /// <summary>
        /// async void, so an exception thrown while setting focus is not returned to the caller.
        /// </summary>
        protected override async void OnAppearing()
        {
            base.OnAppearing();
            await SetFocus(null);
        }
    }
}
