/*
 * Builds the row cell for an empty-Lagerplatz entry on the Beleg info page. The cell stacks a bold
 * translated heading, a two-row grid with a translated caption above the bound Lagerplatz value,
 * and a one-unit-high separator line. Only the Lagerplatz text is data-bound. All other text and
 * every colour is fixed when the cell is created.
 */
using belnetor.Mde.Next.ViewModels;
using Xamarin.CommunityToolkit.UI.Views.Options;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Views
{
    public partial class MdeBelegInfoPage : ContentPage
    {
        /// <summary>
        /// Each call builds a new ViewCell with new child views, including its own lagerplatzLabel.
        /// A view can have only one parent, so cells never share a label.
        /// </summary>
        private ViewCell LoadDataTemplate()
        {
            var lagerplatzLabel = new Label
            {
                FontSize = 16, TextColor= Mde.Next.Resources.AppColors.Current.GrayDarker,
            };
            // The path "Lagerplatz" resolves against the cell's BindingContext. If that object has
            // no such property, the label simply stays empty.
            lagerplatzLabel.SetBinding(Label.TextProperty, "Lagerplatz");

            // Colours are read from AppColors.Current once, at build time, and are not bound. A
            // cell that already exists keeps its colours if Current changes later.
            return new ViewCell
            {
                View = new StackLayout
                {
                    Padding = new Thickness(16, 4),
                    Spacing = 5,
                    Children =
                {
                    new Label
                    {
                        // TailTruncation keeps a long heading on a single line and ends it with an
                        // ellipsis.
                        Text = GetTranslation("LeerLagerplatzInventur"),
                        FontSize = 18, FontAttributes = FontAttributes.Bold, TextColor= Mde.Next.Resources.AppColors.Current.BlueDarkest,
                        LineBreakMode = LineBreakMode.TailTruncation,
                        MinimumHeightRequest = 24,
                        HorizontalOptions = LayoutOptions.StartAndExpand
                    },
                    new Grid()
                    { Margin = new Thickness(0,0,0,0),
                        RowSpacing = 0,
                        ColumnDefinitions= new ColumnDefinitionCollection()
                        {
                            new ColumnDefinition{ Width = new GridLength(1,GridUnitType.Auto) },
                            new ColumnDefinition{ Width = new GridLength(1,GridUnitType.Star) },
                        },
                        RowDefinitions= new RowDefinitionCollection()
                        {
                            new RowDefinition{ Height = new GridLength(18) },
                            new RowDefinition{ Height = new GridLength(22) },
                        },
                        HorizontalOptions = LayoutOptions.Start,
                        Children=
                        {
                            {
                                new StackLayout()
                                {
                                    // The trailing "1, 0" puts the caption in column 1, row 0.
                                    // Column 0 has no children, so its Auto width collapses to
                                    // zero.
                                    Orientation=StackOrientation.Horizontal,
                                    HorizontalOptions = LayoutOptions.EndAndExpand,
                                    Children=
                                    {
                                        new Label
                                        { Text = GetTranslation("CaptionLagerplatz"),
                                            FontSize = 12, TextColor= Mde.Next.Resources.AppColors.Current.GrayDarker
                                        },
                                    } //End StackLayout
                                }, 1, 0
                            },
                            {
                                new StackLayout()
                                {
                                    // The "1, 1" places the value in the 22-unit row directly
                                    // under the caption's 18-unit row.
                                    Orientation=StackOrientation.Horizontal,
                                    HorizontalOptions = LayoutOptions.EndAndExpand,
                                    Children=
                                    {
                                        lagerplatzLabel,
                                    } //End StackLayout
                                }, 1, 1
                            },
                        } // End Grid Children
                    },
                    new BoxView { BackgroundColor=Mde.Next.Resources.AppColors.Current.BlueLight, HeightRequest=1 },
                    }
                }
            };
        }
    }
}
