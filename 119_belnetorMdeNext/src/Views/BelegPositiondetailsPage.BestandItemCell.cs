using belnetor.Extensions.Http;
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.PlatformConfiguration;
using Xamarin.Forms.Xaml;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.ViewModels;
using Application = Xamarin.Forms.Application;
namespace belnetor.Mde.Next.Views
{
    public partial class BelegPositiondetailsPage : TabbedPage
    {
        /// <summary>
        /// Builds two tabs in code: "Detail" (a ContentPageAction whose edit button raises
        /// OnEditClicked) and "Menge" (a DoubleListView). Tabs show in the order they are added to
        /// Children.
        /// </summary>
#if OTHER_VERSION // repeat of a member built in another piece of this class
        public BelegPositiondetailsPage()
        {
            this.SetValue(global::Xamarin.Forms.NavigationPage.HasNavigationBarProperty, false);
            var __f = new global::belnetor.Mde.Next.Controls.ContentPageAction();
            global::Xamarin.Forms.Xaml.Extensions.LoadFromXaml(__f, typeof(global::belnetor.Mde.Next.Controls.ContentPageAction));
            var subCategory = new ContentPage() { Title = "Detail"  };
            var details = __f;
            details.ActionEdit.Clicked += OnEditClicked;
            subCategory.Content = details;
            // Binds to the page's BindingContext, so a context assigned to the page later also
            // reaches the child pages.
            subCategory.SetBinding(BindableObject.BindingContextProperty, new Binding(nameof(BindingContext), source: this));
            details.HeaderCaption = "CaptionBelegPositionBestand";
            this.Children.Add(subCategory);
            var __i = new global::belnetor.Mde.Next.Controls.DoubleListView();
            // Sets the flag on the view itself, before its XAML is loaded, so each tab page does
            // not add a navigation bar of its own.
            __i.SetValue(global::Xamarin.Forms.NavigationPage.HasNavigationBarProperty, false);
            global::Xamarin.Forms.Xaml.Extensions.LoadFromXaml(__i, typeof(global::belnetor.Mde.Next.Controls.DoubleListView));
            var subCategory1 = new ContentPage { Title = "Menge" };
            var childList = __i;
            subCategory1.Content = childList;
            subCategory1.SetBinding(BindableObject.BindingContextProperty, new Binding(nameof(BindingContext), source: this));
            childList.HasDataImage = false;
            childList.HasSubText = false;
            childList.HasToolbar = false;
            this.Children.Add(subCategory1);
        }
#endif

        /// <summary>
        /// Builds the cell for one stock entry: a colour bar on the left and a four-row grid. Row 0
        /// holds the short name and the blocked-store icon, rows 1 to 3 hold batch, expiry date and
        /// stock, each with a caption.
        /// </summary>
        private ViewCell CreateBestandItemCell()
        {
            var cell = new ViewCell();
            var root = new StackLayout { Spacing = 0 };
            var content = new StackLayout { Spacing = 0 };

            var itemRow = new StackLayout
            {
                Orientation = StackOrientation.Horizontal,
                Padding = new Thickness(0),
                Margin = new Thickness(0)
            };
            // Bound to ShowListItem, so an entry can be hidden while its separator line stays
            // visible.
            itemRow.SetBinding(VisualElement.IsVisibleProperty, "ShowListItem");

            var freigabeBar = new BoxView
            {
                Margin = new Thickness(0),
                WidthRequest = 10,
                VerticalOptions = LayoutOptions.Fill
            };
            // The bar's width is fixed at 10 and its colour comes from FreigabeColor, so the
            // release status shows as colour only.
            freigabeBar.SetBinding(VisualElement.BackgroundColorProperty, "FreigabeColor");
            itemRow.Children.Add(freigabeBar);

            var textStack = new StackLayout { HorizontalOptions = LayoutOptions.FillAndExpand };

            var grid = new Grid
            {
                HorizontalOptions = LayoutOptions.CenterAndExpand,
                Padding = new Thickness(10, 8, 20, 12),
                Margin = new Thickness(0),
                RowSpacing = 2
            };
            grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(22) });
            grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(20) });
            grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(20) });
            grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(20) });
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
            // The fixed 25-unit third column holds the icon. Values in rows 1 to 3 span columns 1
            // and 2, so they may run into the icon's space.
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(25) });

            var kurzbezeichnung = new Label
            {
                FontSize = 18,
                FontAttributes = FontAttributes.Bold,
                TextColor = GetResourceColor("BlueDarkest"),
                LineBreakMode = LineBreakMode.TailTruncation,
                HorizontalOptions = LayoutOptions.FillAndExpand
            };
            kurzbezeichnung.SetBinding(Label.TextProperty, "Kurzbezeichnung");
            // Spans both star columns, so a long name is truncated before it reaches the icon
            // column.
            AddToGrid(grid, kurzbezeichnung, 0, 0, 2);

            var iconIstSperrlager = new Label
            {
                StyleId = "iconIstSperrlager",
                Text = "\uE897",
                TextColor = GetResourceColor("BlueDarkest"),
                FontSize = 24,
                FontFamily = "MaterialIcons",
                HorizontalOptions = LayoutOptions.FillAndExpand,
                HorizontalTextAlignment = TextAlignment.End
            };
            iconIstSperrlager.SetBinding(VisualElement.IsVisibleProperty, "IstSperrlager");
            AddToGrid(grid, iconIstSperrlager, 0, 2, 1);

            var chargeCaption = new Label
            {
                FontSize = 16,
                TextColor = GetResourceColor("GrayDarker")
            };
            // Binds through the translation extension instead of setting fixed text, so the
            // caption follows its localized resource.
            chargeCaption.SetBinding(Label.TextProperty, Translate("CaptionCharge"));
            AddToGrid(grid, chargeCaption, 1, 0, 1);

            var charge = new Label
            {
                FontSize = 16,
                TextColor = GetResourceColor("BlueDarkest"),
                TextTransform = TextTransform.Uppercase,
                LineBreakMode = LineBreakMode.NoWrap,
                HorizontalOptions = LayoutOptions.FillAndExpand,
                HorizontalTextAlignment = TextAlignment.Start
            };
            charge.SetBinding(Label.TextProperty, "Charge");
            AddToGrid(grid, charge, 1, 1, 2);

            var verfallsdatumCaption = new Label
            {
                FontSize = 16,
                TextColor = GetResourceColor("GrayDarker")
            };
            verfallsdatumCaption.SetBinding(Label.TextProperty, Translate("CaptionVerfallsdatum"));
            AddToGrid(grid, verfallsdatumCaption, 2, 0, 1);

            var verfallsdatum = new Label
            {
                FontSize = 16,
                TextColor = GetResourceColor("BlueDarkest"),
                LineBreakMode = LineBreakMode.NoWrap,
                HorizontalOptions = LayoutOptions.FillAndExpand,
                HorizontalTextAlignment = TextAlignment.Start
            };
            // Shows the date as day.month.year, e.g. 05.03.2025. A null value shows as empty text.
            verfallsdatum.SetBinding(Label.TextProperty, "Verfallsdatum", stringFormat: "{0:dd.MM.yyyy}");
            AddToGrid(grid, verfallsdatum, 2, 1, 2);

            var bestandCaption = new Label
            {
                FontSize = 16,
                TextColor = GetResourceColor("GrayDarker")
            };
            // This caption is bound to the item instead of a translation key, so each entry can
            // supply its own label for the stock value.
            bestandCaption.SetBinding(Label.TextProperty, "BestandDisplayCaption");
            AddToGrid(grid, bestandCaption, 3, 0, 1);

            var bestand = new Label
            {
                FontSize = 16,
                TextColor = GetResourceColor("BlueDarkest"),
                LineBreakMode = LineBreakMode.NoWrap,
                HorizontalOptions = LayoutOptions.FillAndExpand,
                HorizontalTextAlignment = TextAlignment.Start
            };
            bestand.SetBinding(Label.TextProperty, "BestandDisplay");
            AddToGrid(grid, bestand, 3, 1, 2);

            textStack.Children.Add(grid);
            itemRow.Children.Add(textStack);
            content.Children.Add(itemRow);
            root.Children.Add(content);

            var separator = new BoxView
            {
                BackgroundColor = GetResourceColor("BlueLight"),
                HeightRequest = 1,
                Margin = new Thickness(10, 0)
            };
            root.Children.Add(separator);

            cell.View = root;
            return cell;
        }

        private static void AddToGrid(Grid grid, View view, int row, int column, int columnSpan)
        {
            Grid.SetRow(view, row);
            Grid.SetColumn(view, column);
            // A span of 1 is the Grid default, so it is only set when larger.
            if (columnSpan > 1)
                Grid.SetColumnSpan(view, columnSpan);
            grid.Children.Add(view);
        }

        private static BindingBase Translate(string key)
        {
            var extension = new TranslateExtension { Text = key };
            // Calls the markup extension by hand with no service provider. This only works if
            // ProvideValue does not use its argument.
            return ((IMarkupExtension<BindingBase>)extension).ProvideValue(null);
        }

        /// <summary>
        /// Looks in the page's own resources first, then in the application resources. If neither
        /// holds the key, the indexer throws. A value that is not a Color makes the cast throw.
        /// </summary>
#if OTHER_VERSION // repeat of a member built in another piece of this class
        private Color GetResourceColor(string key)
        {
            if (Resources != null && Resources.TryGetValue(key, out var value))
                return (Color)value;
            return (Color)Application.Current.Resources[key];
        }
#endif
    }
}
