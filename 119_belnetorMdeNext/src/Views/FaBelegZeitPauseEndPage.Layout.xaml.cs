/*
 * Builds a Xamarin.Forms page in code. The page has a navigation-bar title, an article block and
 * an input block. The input block holds a position entry, two quantity fields, start, end and
 * duration time fields, and two buttons, with data, flags and commands bound by property path to a
 * PpsZeiterfassungViewModel. InitializeComponent fills the page's resources with the inverted-bool
 * converter, sets the title view and then stacks the results of CreateArticleInfo and
 * CreateInputArea in that order. Colors come through ResourceColor, which falls back from page to
 * application resources, and captions are bindings produced by Translate. The page's code reads no
 * input itself; edits, submits and taps reach view model properties and commands only through the
 * bindings.
 */
using Xamarin.CommunityToolkit.Converters;
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.ViewModels;

namespace belnetor.Mde.Next.Views
{
    public partial class FaBelegZeitPauseEndPage : ContentPage
    {
        /// <summary>
        /// Input controls are created in CreateInputArea and kept as fields, so they are null until
        /// InitializeComponent has run; each one's StyleId repeats its field name.
        /// </summary>
        private IconedEntry BelPos;
        private IconedEntry txtMenge;
        private IconedEntry txtMengeGut;
        private IconedEntryTimePicker StartPicker;
        private IconedEntryTimePicker EndPicker;
        private IconedEntryTimePicker DurationPicker;
        private Button StopButton;
        private Button SaveButton;

        public FaBelegZeitPauseEndPage()
        {
            // Must run before anything else touches the page, since it creates the Resources
            // dictionary and every control.
            InitializeComponent();

            // The bindings made in InitializeComponent name only property paths, so they resolve
            // against whatever object is the BindingContext and follow this assignment.
            BindingContext = new PpsZeiterfassungViewModel();
        }

        /// <summary>
        /// Order matters here: Resources is replaced before any control is built, because
        /// CreateInputArea fetches InvertedBoolConverter through the dictionary indexer, which
        /// throws when the key is absent. The new dictionary holds only that converter, so every
        /// ResourceColor lookup falls through to the application resources.
        /// </summary>
        private void InitializeComponent()
        {
            Resources = new ResourceDictionary
            {
                { "InvertedBoolConverter", new InvertedBoolConverter() }
            };
            BindingContext = new PpsZeiterfassungViewModel();

            NavigationPage.SetTitleView(this, CreateTitleView());

            var mainLayout = new StackLayout
            {
                Spacing = 0,
                Padding = new Thickness(16, 8),
                Margin = new Thickness(0),
                VerticalOptions = LayoutOptions.EndAndExpand
            };
            mainLayout.Children.Add(CreateArticleInfo());
            mainLayout.Children.Add(CreateInputArea());

            Content = mainLayout;
        }

        /// <summary>
        /// Two fixed rows with no row spacing hold the caption (25 units) above the employee name
        /// (18 units). The surrounding stack adds 5 units top and bottom, giving the title view 25
        /// + 18 + 5 + 5 = 53 units of height.
        /// </summary>
        private View CreateTitleView()
        {
            // Tail truncation keeps a long caption on one line within its fixed 25-unit row
            // instead of wrapping.
            var captionLabel = new Label
            {
                TextColor = Color.White,
                FontSize = 16,
                Padding = new Thickness(0),
                Margin = new Thickness(0),
                LineBreakMode = LineBreakMode.TailTruncation
            };
            Grid.SetRow(captionLabel, 0);
            Grid.SetColumn(captionLabel, 0);
            captionLabel.SetBinding(Label.TextProperty, "FaBelegCaption");

            var employeeLabel = new Label
            {
                TextColor = Color.White,
                FontSize = 12,
                Padding = new Thickness(0),
                Margin = new Thickness(0)
            };
            Grid.SetRow(employeeLabel, 1);
            Grid.SetColumn(employeeLabel, 0);
            employeeLabel.SetBinding(Label.TextProperty, "Mitarbeiter");

            var titleGrid = new Grid
            {
                RowSpacing = 0,
                RowDefinitions =
                {
                    new RowDefinition { Height = 25 },
                    new RowDefinition { Height = 18 }
                },
                ColumnDefinitions =
                {
                    new ColumnDefinition()
                }
            };
            titleGrid.Children.Add(captionLabel);
            titleGrid.Children.Add(employeeLabel);

            var titleLayout = new StackLayout
            {
                Padding = new Thickness(0, 5)
            };
            titleLayout.Children.Add(titleGrid);

            return titleLayout;
        }

        /// <summary>
        /// Stacks, with zero spacing, the article caption, a row holding article number and memo
        /// icon, then the matchcode caption and value. The 16-unit top margin on the matchcode
        /// caption is the only gap between the two pairs.
        /// </summary>
        private View CreateArticleInfo()
        {
            var articleCaption = new Label
            {
                FontSize = 12,
                TextColor = ResourceColor("GrayDarker")
            };
            articleCaption.SetBinding(Label.TextProperty, Translate("CaptionArtikel"));

            // FillAndExpand lets the number take all width the horizontal row leaves over, which
            // pushes the memo icon to the right edge.
            var articleNumber = new Label
            {
                FontAttributes = FontAttributes.Bold,
                FontSize = 26,
                TextColor = ResourceColor("BlueDarkest"),
                HorizontalOptions = LayoutOptions.FillAndExpand
            };
            articleNumber.SetBinding(Label.TextProperty, "FaBeleg.Artikelnummer");

            // The icon is a fixed glyph from the MaterialIcons font family, not bound text.
            var memoLabel = new Label
            {
                HorizontalOptions = LayoutOptions.End,
                Text = "\uE88F",
                TextColor = ResourceColor("Interactive"),
                FontSize = 24,
                FontFamily = "MaterialIcons",
                VerticalOptions = LayoutOptions.End
            };
            memoLabel.SetBinding(IsVisibleProperty, "ShowMemo");
            // The recognizer resolves ShowMemoCommand against the label's binding context. Tapping
            // the icon therefore runs the view model command, and while ShowMemo is false the
            // hidden label takes no taps.
            var memoTap = new TapGestureRecognizer();
            memoTap.SetBinding(TapGestureRecognizer.CommandProperty, "ShowMemoCommand");
            memoLabel.GestureRecognizers.Add(memoTap);

            var articleRow = new StackLayout
            {
                Margin = new Thickness(0),
                Padding = new Thickness(0),
                Orientation = StackOrientation.Horizontal
            };
            articleRow.Children.Add(articleNumber);
            articleRow.Children.Add(memoLabel);

            var matchcodeCaption = new Label
            {
                Margin = new Thickness(0, 16, 0, 0),
                FontSize = 12,
                TextColor = ResourceColor("GrayDarker")
            };
            matchcodeCaption.SetBinding(Label.TextProperty, Translate("CaptionMatchcode"));

            var matchcodeLabel = new Label
            {
                FontSize = 18,
                TextColor = ResourceColor("BlueDarkest")
            };
            matchcodeLabel.SetBinding(Label.TextProperty, "FaBeleg.Matchcode");

            var articleLayout = new StackLayout
            {
                Spacing = 0,
                Padding = new Thickness(0)
            };
            articleLayout.Children.Add(articleCaption);
            articleLayout.Children.Add(articleRow);
            articleLayout.Children.Add(matchcodeCaption);
            articleLayout.Children.Add(matchcodeLabel);

            return articleLayout;
        }

        /// <summary>
        /// Builds and stores the input controls, grouping the two quantities and then the three
        /// times, each set in a light-blue framed panel. It then stacks position entry, both panels
        /// and both buttons. With spacing 0 the vertical gaps come only from margins: 11 above the
        /// position entry, 8 above each frame, 8 below the time frame and 8 below the whole stack.
        /// </summary>
        private View CreateInputArea()
        {
            BelPos = new IconedEntry
            {
                StyleId = "BelPos",
                MainFrameBorderColor = ResourceColor("Blue"),
                ActiveBorderColor = ResourceColor("BlueDarkest"),
                FrameBackgroundColor = ResourceColor("BlueLighter"),
                Margin = new Thickness(0, 11, 0, 0)
            };
            BelPos.SetBinding(IconedEntry.TitleProperty, Translate("CaptionFertigungsPosition"));
            BelPos.SetValue(IconedEntry.LeftIconCodeProperty, "\uF206");
            BelPos.SetBinding(IconedEntry.TextProperty, "BelegPositionBezeichnung");
            BelPos.SetValue(IconedEntry.HasFrameProperty, true);
            BelPos.SetValue(IconedEntry.RightIconCodeProperty, "\uE8B6");
            // The selection icon is the inverse of BelegPositionReadonly. When that flag is true
            // the entry is read-only and the icon hidden; when false the icon shows and tapping it
            // runs SelectFaBelegPositionCommand.
            BelPos.SetBinding(IconedEntry.RightIconVisibleProperty,
                new Binding("BelegPositionReadonly", converter: (IValueConverter)Resources["InvertedBoolConverter"]));
            BelPos.SetBinding(IconedEntry.RightIconTappedCommandProperty, "SelectFaBelegPositionCommand");
            BelPos.SetBinding(IconedEntry.SubmitCommandProperty, "SubmitFaInputCommand");
            BelPos.SetBinding(IconedEntry.IsReadonlyProperty, "BelegPositionReadonly");

            txtMenge = new IconedEntry
            {
                StyleId = "txtMenge",
                MainFrameBorderColor = ResourceColor("Blue"),
                ActiveBorderColor = ResourceColor("BlueDarkest"),
                FrameBackgroundColor = ResourceColor("White")
            };
            // Column 0 of quantityGrid; its two default star columns split the frame's width
            // evenly with txtMengeGut in column 1.
            Grid.SetColumn(txtMenge, 0);
            txtMenge.SetBinding(IconedEntry.TitleProperty, "MengeDescription");
            // Text goes through MengeShown, and the field shows whatever error state and message
            // the view model reports in MengeHasError and MengeError.
            txtMenge.SetBinding(IconedEntry.TextProperty, "MengeShown");
            txtMenge.SetValue(IconedEntry.HasFrameProperty, true);
            txtMenge.SetBinding(IconedEntry.HasErrorProperty, "MengeHasError");
            txtMenge.SetBinding(IconedEntry.ErrorMessageProperty, "MengeError");
            txtMenge.SetBinding(IconedEntry.SubmitCommandProperty, "SubmitMengeCommand");
            txtMenge.SetBinding(IconedEntry.IsReadonlyProperty, "MengeReadonly");
            // The numeric flag is fixed here rather than bound, unlike the read-only state above
            // it.
            txtMenge.SetValue(IconedEntry.IsNummericProperty, true);

            // Mirrors txtMenge, with every bound path carrying the Gut suffix.
            txtMengeGut = new IconedEntry
            {
                StyleId = "txtMengeGut",
                MainFrameBorderColor = ResourceColor("Blue"),
                ActiveBorderColor = ResourceColor("BlueDarkest"),
                FrameBackgroundColor = ResourceColor("White")
            };
            Grid.SetColumn(txtMengeGut, 1);
            txtMengeGut.SetBinding(IconedEntry.TitleProperty, "MengeGutDescription");
            txtMengeGut.SetBinding(IconedEntry.TextProperty, "MengeGutShown");
            txtMengeGut.SetValue(IconedEntry.HasFrameProperty, true);
            txtMengeGut.SetBinding(IconedEntry.HasErrorProperty, "MengeGutHasError");
            txtMengeGut.SetBinding(IconedEntry.ErrorMessageProperty, "MengeGutError");
            txtMengeGut.SetBinding(IconedEntry.SubmitCommandProperty, "SubmitMengeGutCommand");
            txtMengeGut.SetBinding(IconedEntry.IsReadonlyProperty, "MengeGutReadonly");
            txtMengeGut.SetValue(IconedEntry.IsNummericProperty, true);

            var quantityGrid = new Grid
            {
                ColumnDefinitions =
                {
                    new ColumnDefinition(),
                    new ColumnDefinition()
                }
            };
            quantityGrid.Children.Add(txtMenge);
            quantityGrid.Children.Add(txtMengeGut);

            var quantityFrame = new Frame
            {
                BackgroundColor = ResourceColor("BlueLighter"),
                CornerRadius = 4,
                Margin = new Thickness(0, 8, 0, 0),
                Padding = new Thickness(12),
                HasShadow = false,
                Content = quantityGrid
            };

            // The start picker binds only title, time and read-only state; it has no error, text
            // or submit binding.
            StartPicker = new IconedEntryTimePicker
            {
                StyleId = "StartPicker",
                MainFrameBorderColor = ResourceColor("Blue"),
                ActiveBorderColor = ResourceColor("BlueDarkest"),
                FrameBGColor = ResourceColor("White")
            };
            Grid.SetColumn(StartPicker, 0);
            StartPicker.SetBinding(IconedEntryTimePicker.TitleProperty, Translate("CaptionStart"));
            StartPicker.SetBinding(IconedEntryTimePicker.TimeProperty, "Start");
            StartPicker.SetValue(IconedEntryTimePicker.HasFrameProperty, true);
            StartPicker.SetBinding(IconedEntryTimePicker.IsReadonlyProperty, "StartReadonly");
            StartPicker.SetValue(IconedEntryTimePicker.MaskProperty, "__:__:__");

            EndPicker = new IconedEntryTimePicker
            {
                StyleId = "EndPicker",
                MainFrameBorderColor = ResourceColor("Blue"),
                ActiveBorderColor = ResourceColor("BlueDarkest"),
                FrameBGColor = ResourceColor("White")
            };
            Grid.SetColumn(EndPicker, 1);
            EndPicker.SetBinding(IconedEntryTimePicker.TitleProperty, Translate("CaptionEnde"));
            EndPicker.SetBinding(IconedEntryTimePicker.TimeProperty, "End");
            // End is the only picker bound to a text value (EndText) as well as a time, and the
            // only one with error and message bindings.
            EndPicker.SetBinding(IconedEntryTimePicker.TextProperty, "EndText");
            EndPicker.SetValue(IconedEntryTimePicker.HasFrameProperty, true);
            EndPicker.SetBinding(IconedEntryTimePicker.HasErrorProperty, "EndHasError");
            EndPicker.SetBinding(IconedEntryTimePicker.ErrorMessageProperty, "EndError");
            EndPicker.SetBinding(IconedEntryTimePicker.SubmitCommandProperty, "SubmitEndTimeCommand");
            EndPicker.SetBinding(IconedEntryTimePicker.IsReadonlyProperty, "EndReadonly");
            // Start and end share the same three-group mask; the duration picker is given an empty
            // mask instead.
            EndPicker.SetValue(IconedEntryTimePicker.MaskProperty, "__:__:__");

            var timeGrid = new Grid
            {
                ColumnDefinitions =
                {
                    new ColumnDefinition(),
                    new ColumnDefinition()
                }
            };
            timeGrid.Children.Add(StartPicker);
            timeGrid.Children.Add(EndPicker);

            // Duration sits on its own full-width row below the start/end grid, and submitting it
            // runs SubmitDurationCommand.
            DurationPicker = new IconedEntryTimePicker
            {
                StyleId = "DurationPicker",
                MainFrameBorderColor = ResourceColor("Blue"),
                ActiveBorderColor = ResourceColor("BlueDarkest"),
                FrameBGColor = ResourceColor("White")
            };
            DurationPicker.SetBinding(IconedEntryTimePicker.TitleProperty, Translate("CaptionDauer"));
            DurationPicker.SetBinding(IconedEntryTimePicker.TimeProperty, "Duration");
            DurationPicker.SetValue(IconedEntryTimePicker.HasFrameProperty, true);
            DurationPicker.SetBinding(IconedEntryTimePicker.SubmitCommandProperty, "SubmitDurationCommand");
            DurationPicker.SetBinding(IconedEntryTimePicker.IsReadonlyProperty, "DurationReadonly");
            DurationPicker.SetValue(IconedEntryTimePicker.MaskProperty, "");

            var timeLayout = new StackLayout
            {
                Padding = new Thickness(0),
                Margin = new Thickness(0),
                Spacing = 8
            };
            // The stack's spacing of 8 is the only gap between the start/end row and the duration
            // row.
            timeLayout.Children.Add(timeGrid);
            timeLayout.Children.Add(DurationPicker);

            var timeFrame = new Frame
            {
                BackgroundColor = ResourceColor("BlueLighter"),
                CornerRadius = 4,
                Margin = new Thickness(0, 8, 0, 8),
                Padding = new Thickness(12),
                HasShadow = false,
                Content = timeLayout
            };

            // HeightRequest and MinimumHeightRequest are both 48, so layout does not shrink the
            // button below that height.
            StopButton = new Button
            {
                StyleId = "StopButton",
                BackgroundColor = ResourceColor("Success"),
                TextTransform = TextTransform.Uppercase,
                TextColor = ResourceColor("White"),
                FontSize = 16,
                CornerRadius = 4,
                HeightRequest = 48,
                MinimumHeightRequest = 48
            };
            StopButton.SetBinding(Button.TextProperty, Translate("CaptionStop"));
            StopButton.SetBinding(Button.CommandProperty, "StopCommand");
            StopButton.SetBinding(IsVisibleProperty, "IsStandardMode");

            SaveButton = new Button
            {
                StyleId = "SaveButton",
                BackgroundColor = ResourceColor("Success"),
                TextTransform = TextTransform.Uppercase,
                TextColor = ResourceColor("White"),
                FontSize = 16,
                CornerRadius = 4,
                HeightRequest = 48,
                MinimumHeightRequest = 48
            };
            SaveButton.SetBinding(Button.TextProperty, Translate("CaptionSpeichern"));
            // Runs the same StopCommand as StopButton; only the caption and the visibility flag
            // differ. IsAdminMode here against IsStandardMode there leaves the choice of which
            // button appears to the view model.
            SaveButton.SetBinding(Button.CommandProperty, "StopCommand");
            SaveButton.SetBinding(IsVisibleProperty, "IsAdminMode");

            var inputLayout = new StackLayout
            {
                Padding = new Thickness(0),
                Margin = new Thickness(0, 0, 0, 8),
                Spacing = 0,
                VerticalOptions = LayoutOptions.EndAndExpand
            };
            inputLayout.Children.Add(BelPos);
            inputLayout.Children.Add(quantityFrame);
            inputLayout.Children.Add(timeFrame);
            inputLayout.Children.Add(StopButton);
            inputLayout.Children.Add(SaveButton);

            return inputLayout;
        }

        /// <summary>
        /// Creates the toolkit's TranslateExtension in code and asks it directly for its binding.
        /// The service provider is null because no XAML parser supplies one here. Callers hand the
        /// result to SetBinding, so captions are bindings rather than fixed strings.
        /// </summary>
        private static BindingBase Translate(string key)
        {
            return new TranslateExtension { Text = key }.ProvideValue(null);
        }

        /// <summary>
        /// Looks in the page's own Resources first, then indexes Application.Current.Resources. A
        /// key missing from both throws from the indexer, and a value that is not a Color throws on
        /// the cast. For example, ResourceColor("Blue") finds nothing among the page's resources,
        /// which hold only the converter, and returns the application's entry.
        /// </summary>
        private Color ResourceColor(string key)
        {
            if (Resources.TryGetValue(key, out var value))
                return (Color)value;

            return (Color)Application.Current.Resources[key];
        }
    }
}
