/*
 * Builds the serial-number page's visual tree in code: two item templates and a selector in the
 * page resources, a two-line title view, a tappable mode header, a filter entry, a grouped list
 * and a footer showing progress, remaining quantity and a confirm button. InitializeComponent
 * registers the templates before the list uses the selector, then sets a new
 * SeriennummernViewModel as binding context, so every string path bound here names a property or
 * command of that view model. Static helpers build each section, taking colors from application
 * resources and captions from TranslateExtension bindings.
 */
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Internals;
using Xamarin.Forms.Xaml;

using belnetor.Mde.Next.Behaviors;
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.ViewModels;

namespace belnetor.Mde.Next.Views
{
    public partial class SeriennummerPage : ContentPage
    {
		/// <summary>
		/// Resources is assigned before the templates are added, and each template loader gets the
		/// template, the dictionary and the page as parentValues. The filter entry forwards text
		/// changes to FilterCommand, Enter to AddSeriennummerCommand and right-icon taps to
		/// AddSeriennummerNewAutoVorschlagCommand, with that icon shown only while
		/// ShowNewSeriennummer is true. The list recycles cells, groups items, binds SelectedObject
		/// two-way and sends ItemTapped to ItemSelectedCommand through a behavior, so taps reach
		/// the view model even without a selection change. Its group header loader is also handed
		/// the list and content.
		/// </summary>
		private void InitializeComponent()
		{
			var resources = new ResourceDictionary();
			Resources = resources;

			var seriennummernTemplate = new DataTemplate();
			((IDataTemplate)seriennummernTemplate).LoadTemplate = new SeriennummernTemplateLoader
			{
				parentValues = new object[] { seriennummernTemplate, resources, this },
				root = this
			}.LoadDataTemplate;
			resources.Add("Seriennummern", seriennummernTemplate);

			var lagerbestandTemplate = new DataTemplate();
			((IDataTemplate)lagerbestandTemplate).LoadTemplate = new SeriennummernLagerbestandTemplateLoader
			{
				parentValues = new object[] { lagerbestandTemplate, resources, this },
				root = this
			}.LoadDataTemplate;
			resources.Add("SeriennummernLagerbestand", lagerbestandTemplate);

			var templateSelector = new SeriennummerDataTemplateSelector
			{
				ErfasstTemplate = seriennummernTemplate,
				BestandTemplate = lagerbestandTemplate
			};
			resources.Add("SerienTemplateSelector", templateSelector);

			NavigationPage.SetTitleView(this, CreateTitleView());
			BindingContext = new SeriennummernViewModel();

			var content = new StackLayout { Spacing = 0, Padding = 0, Margin = 0 };

			content.Children.Add(CreateModeHeader());

			var filterBar = new StackLayout
			{
				HeightRequest = 52,
				BackgroundColor = GetColor("BlueLighter"),
				Padding = 16,
				Margin = 0,
				Spacing = 0
			};
			SeriennummerFilter = new IconedEntry();
			SeriennummerFilter.StyleId = "SeriennummerFilter";
			SeriennummerFilter.SetBinding(IconedEntry.TitleProperty, Translate("CaptionSerien"));
			SeriennummerFilter.SetValue(IconedEntry.LeftIconCodeProperty, "\uF206");
			SeriennummerFilter.SetBinding(IconedEntry.TextProperty, "SeriennummerFilter");
			SeriennummerFilter.SetValue(IconedEntry.HasFrameProperty, true);
			SeriennummerFilter.MainFrameBorderColor = GetColor("Blue");
			SeriennummerFilter.ActiveBorderColor = GetColor("BlueDarkest");
			SeriennummerFilter.FrameBackgroundColor = GetColor("White");
			SeriennummerFilter.SetBinding(IconedEntry.TextChangedCommandProperty, "FilterCommand");
			SeriennummerFilter.SetValue(IconedEntry.RightIconCodeProperty, "\uE145");
			SeriennummerFilter.SetBinding(IconedEntry.RightIconTappedCommandProperty, "AddSeriennummerNewAutoVorschlagCommand");
			SeriennummerFilter.SetBinding(IconedEntry.SubmitCommandProperty, "AddSeriennummerCommand");
			SeriennummerFilter.SetBinding(IconedEntry.RightIconVisibleProperty, "ShowNewSeriennummer");
			filterBar.Children.Add(SeriennummerFilter);
			content.Children.Add(filterBar);

			list = new ListView(ListViewCachingStrategy.RecycleElement)
			{
				StyleId = "list",
				HasUnevenRows = true,
				SeparatorVisibility = SeparatorVisibility.None,
				IsGroupingEnabled = true,
				ItemTemplate = templateSelector
			};
			list.SetBinding(ListView.ItemsSourceProperty, "ListSource");
			list.SetBinding(ListView.SelectedItemProperty, "SelectedObject", BindingMode.TwoWay);
			var itemTappedBehavior = new EventToCommandBehavior();
			itemTappedBehavior.SetValue(EventToCommandBehavior.EventNameProperty, "ItemTapped");
			itemTappedBehavior.SetBinding(EventToCommandBehavior.CommandProperty, "ItemSelectedCommand");
			list.Behaviors.Add(itemTappedBehavior);

			var groupHeaderTemplate = new DataTemplate();
			((IDataTemplate)groupHeaderTemplate).LoadTemplate = new GroupHeaderTemplateLoader
			{
				parentValues = new object[] { groupHeaderTemplate, list, content, this },
				root = this
			}.LoadDataTemplate;
			list.GroupHeaderTemplate = groupHeaderTemplate;
			content.Children.Add(list);

			content.Children.Add(CreateFooter());

			Content = content;
		}

		private static View CreateTitleView()
		{
			// Rows of 25 and 18 give the title and subtitle a fixed 43-unit block, and the 50-wide
			// second column stays empty, keeping text clear of the right edge.
			var titleGrid = new Grid { RowSpacing = 0 };
			titleGrid.RowDefinitions.Add(new RowDefinition { Height = 25 });
			titleGrid.RowDefinitions.Add(new RowDefinition { Height = 18 });
			titleGrid.ColumnDefinitions.Add(new ColumnDefinition());
			titleGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = 50 });

			var titleLabel = new Label
			{
				TextColor = Color.White,
				FontSize = 16,
				Padding = 0,
				Margin = 0,
				LineBreakMode = LineBreakMode.TailTruncation
			};
			titleLabel.SetBinding(Label.TextProperty, "Title");
			Grid.SetRow(titleLabel, 0);
			Grid.SetColumn(titleLabel, 0);
			titleGrid.Children.Add(titleLabel);

			var subtitleLabel = new Label
			{
				TextColor = Color.White,
				FontSize = 14,
				Padding = 0,
				Margin = 0,
				LineBreakMode = LineBreakMode.TailTruncation
			};
			subtitleLabel.SetBinding(Label.TextProperty, "Subtitle");
			Grid.SetRow(subtitleLabel, 1);
			Grid.SetColumn(subtitleLabel, 0);
			titleGrid.Children.Add(subtitleLabel);

			var titleView = new StackLayout { Padding = new Thickness(0, 5) };
			titleView.Children.Add(titleGrid);
			return titleView;
		}

		private static View CreateModeHeader()
		{
			// The whole header hides when ListHeaderVisible is false, taking both mode tabs with
			// it.
			var header = new StackLayout { Spacing = 0, Padding = 0, Margin = 0 };
			header.SetBinding(VisualElement.IsVisibleProperty, "ListHeaderVisible");

			var headerGrid = new Grid
			{
				Margin = new Thickness(0, 0, 0, 0),
				RowSpacing = 0,
				HorizontalOptions = LayoutOptions.Start,
				BackgroundColor = GetColor("BlueLight")
			};
			headerGrid.RowDefinitions.Add(new RowDefinition { Height = 45 });
			headerGrid.RowDefinitions.Add(new RowDefinition { Height = 3 });
			headerGrid.ColumnDefinitions.Add(new ColumnDefinition());
			headerGrid.ColumnDefinitions.Add(new ColumnDefinition());

			// Column 0 switches to the stock mode (Bestand) and column 1 to the captured mode
			// (Erfasst); each tab's underline appears only while its own flag is true.
			headerGrid.Children.Add(CreateModeLabel("CaptionLagerbestand", SeriennummernMode.Bestand, 0));
			headerGrid.Children.Add(CreateModeIndicator("ShowLagerbestand", 0));
			headerGrid.Children.Add(CreateModeLabel("CaptionSeriennummern", SeriennummernMode.Erfasst, 1));
			headerGrid.Children.Add(CreateModeIndicator("ShowSerien", 1));

			header.Children.Add(headerGrid);
			return header;
		}

		private static Label CreateModeLabel(string captionKey, SeriennummernMode mode, int column)
		{
			var label = new Label
			{
				TextTransform = TextTransform.Uppercase,
				FontSize = 14,
				FontAttributes = FontAttributes.Bold,
				TextColor = GetColor("BlueDarkest"),
				HorizontalTextAlignment = TextAlignment.Center,
				HorizontalOptions = LayoutOptions.FillAndExpand,
				VerticalOptions = LayoutOptions.CenterAndExpand
			};
			Grid.SetRow(label, 0);
			Grid.SetColumn(label, column);
			label.SetBinding(Label.TextProperty, Translate(captionKey));

			// The mode travels as CommandParameter, so a single SetModeCommand serves both tabs.
			var tapGesture = new TapGestureRecognizer { CommandParameter = mode };
			tapGesture.SetBinding(TapGestureRecognizer.CommandProperty, "SetModeCommand");
			label.GestureRecognizers.Add(tapGesture);
			return label;
		}

		private static BoxView CreateModeIndicator(string visibilityPath, int column)
		{
			var indicator = new BoxView
			{
				BackgroundColor = GetColor("BlueDarkest"),
				HeightRequest = 3,
				HorizontalOptions = LayoutOptions.FillAndExpand
			};
			// Row 1 is the 3-unit row, matching the indicator's HeightRequest, so the underline
			// sits directly beneath its caption.
			Grid.SetRow(indicator, 1);
			Grid.SetColumn(indicator, column);
			indicator.SetBinding(VisualElement.IsVisibleProperty, visibilityPath);
			return indicator;
		}

		private static View CreateFooter()
		{
			// Both hand-mode bars are always built, and the MdeUserHandModeRight and
			// MdeUserHandModeLeft bindings decide which is shown. For right-hand mode the rest
			// frame sits at the start and the confirm button at the end, and for left-hand mode
			// the order is mirrored.
			var footer = new StackLayout { Spacing = 0, Padding = 0, Margin = 0 };

			var footerBar = new StackLayout
			{
				HorizontalOptions = LayoutOptions.FillAndExpand,
				VerticalOptions = LayoutOptions.End,
				BackgroundColor = GetColor("BlueDarkest"),
				Margin = 0,
				Padding = 0,
				Spacing = 2,
				HeightRequest = 52
			};

			var progressBar = new ProgressBar
			{
				ProgressColor = GetColor("Success"),
				HeightRequest = 5
			};
			progressBar.SetBinding(ProgressBar.ProgressProperty, "Progress");
			footerBar.Children.Add(progressBar);

			var rightHandBar = new StackLayout
			{
				VerticalOptions = LayoutOptions.Center,
				Orientation = StackOrientation.Horizontal,
				Padding = new Thickness(16, -2, 16, 0)
			};
			rightHandBar.SetBinding(VisualElement.IsVisibleProperty, "MdeUserHandModeRight");
			// Each bar calls the factories again to get its own instances, because one view cannot
			// be a child of two layouts.
			rightHandBar.Children.Add(CreateRestFrame(LayoutOptions.StartAndExpand));
			rightHandBar.Children.Add(CreateSubmitButton(LayoutOptions.EndAndExpand));
			footerBar.Children.Add(rightHandBar);

			var leftHandBar = new StackLayout
			{
				VerticalOptions = LayoutOptions.Center,
				Orientation = StackOrientation.Horizontal,
				Padding = new Thickness(16, -2, 16, 0)
			};
			leftHandBar.SetBinding(VisualElement.IsVisibleProperty, "MdeUserHandModeLeft");
			leftHandBar.Children.Add(CreateSubmitButton(LayoutOptions.StartAndExpand));
			leftHandBar.Children.Add(CreateRestFrame(LayoutOptions.EndAndExpand));
			footerBar.Children.Add(leftHandBar);

			footer.Children.Add(footerBar);
			return footer;
		}

		private static Frame CreateRestFrame(LayoutOptions horizontalOptions)
		{
			var frame = new Frame
			{
				CornerRadius = 15f,
				Padding = new Thickness(7, 0),
				Margin = new Thickness(0, 2),
				HeightRequest = 35,
				WidthRequest = 90,
				HorizontalOptions = horizontalOptions
			};
			// RestColor drives the frame background so the remaining-quantity box can change color
			// from the view model.
			frame.SetBinding(VisualElement.BackgroundColorProperty, "RestColor");

			var restCaption = new Label { FontSize = 12 };
			restCaption.SetBinding(Label.TextProperty, Translate("CaptionRest"));
			var captionLayout = new StackLayout
			{
				HorizontalOptions = LayoutOptions.CenterAndExpand,
				Margin = 0
			};
			captionLayout.Children.Add(restCaption);

			var restAmount = new Label
			{
				FontSize = 20,
				FontAttributes = FontAttributes.Bold
			};
			restAmount.SetBinding(Label.TextProperty, "RestMenge");
			var amountLayout = new StackLayout
			{
				HorizontalOptions = LayoutOptions.CenterAndExpand,
				Margin = new Thickness(0, -6)
			};
			amountLayout.Children.Add(restAmount);

			var frameContent = new StackLayout
			{
				Orientation = StackOrientation.Vertical,
				VerticalOptions = LayoutOptions.CenterAndExpand,
				Padding = 0,
				Margin = 0,
				Spacing = 0
			};
			frameContent.Children.Add(captionLayout);
			frameContent.Children.Add(amountLayout);

			frame.Content = frameContent;
			return frame;
		}

		private static IconButton CreateSubmitButton(LayoutOptions horizontalOptions)
		{
			var button = new IconButton
			{
				BackgroundColor = GetColor("BlueDarkest"),
				HorizontalOptions = horizontalOptions,
				VerticalOptions = LayoutOptions.Center
			};
			// SubmitColor binds the text color and SubmitCommand the action; icon and sizes are
			// fixed values.
			button.SetBinding(IconButton.TextColorProperty, "SubmitColor");
			button.SetValue(IconButton.IconCodeProperty, "\uE86C");
			button.SetBinding(IconButton.TextProperty, Translate("CaptionConfirm"));
			button.SetValue(IconButton.IconSizeProperty, 26);
			button.SetValue(IconButton.FontSizeProperty, 18);
			button.SetBinding(IconButton.CommandProperty, "SubmitCommand");
			return button;
		}

		private static BindingBase Translate(string key)
		{
			// ProvideValue is called with a null service provider, and the BindingBase it returns
			// is handed straight to SetBinding.
			return ((IMarkupExtension<BindingBase>)new TranslateExtension { Text = key }).ProvideValue(null);
		}

		private static Color GetColor(string key)
		{
			// A missing key or a value that is not a Color throws here instead of falling back to
			// a default.
			return (Color)Application.Current.Resources[key];
		}
    }
}
