/*
 * Builds the row template for Vorgang list items in code: a ViewCell holding a padded vertical
 * stack with an id and matchcode row, an account matchcode line, a recipient line and a thin
 * separator. Each label's text is bound by property name to the row's binding context, and every
 * color is looked up by key in the application resources through GetColor.
 */
using Microsoft.Extensions.DependencyInjection;
using Xamarin.Forms;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using MvvmHelpers;
using Xamarin.CommunityToolkit.ObjectModel;

namespace belnetor.Mde.Next
{
    public partial class App : Application
    {
        private DataTemplate LoadDataTemplate()
        {
            // The factory lambda runs once for each cell the list creates, so every row gets its
            // own controls and bindings.
            return new DataTemplate(() =>
            {
                var l1 = new Xamarin.Forms.Label
                {
                    FontSize = 16,
                    LineBreakMode = LineBreakMode.NoWrap,
                    TextColor = GetColor("BlueDarkest")
                };
                l1.SetBinding(Xamarin.Forms.Label.TextProperty, "VorgangIdCaption");
                // The id label never wraps, while this matchcode label truncates with an ellipsis,
                // so a long matchcode gives way first in the shared horizontal row.
                var l2 = new Xamarin.Forms.Label
                {
                    FontSize = 16,
                    LineBreakMode = LineBreakMode.TailTruncation,
                    TextColor = GetColor("BlueDarkest")
                };
                l2.SetBinding(Xamarin.Forms.Label.TextProperty, "Matchcode");
                var s1 = new StackLayout
                {
                    Orientation = StackOrientation.Horizontal,
                    Children = { l1, l2 }
                };
                // Only the id and matchcode row hides when ShowVorgang is false; the account,
                // recipient and separator lines stay visible.
                s1.SetBinding(VisualElement.IsVisibleProperty, "ShowVorgang");
                var l3 = new Xamarin.Forms.Label
                {
                    FontSize = 18,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = GetColor("BlueDarkest"),
                    LineBreakMode = LineBreakMode.TailTruncation
                };
                l3.SetBinding(Xamarin.Forms.Label.TextProperty, "KtoMatchcode");
                var l4 = new Xamarin.Forms.Label
                {
                    FontSize = 16,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = GetColor("GrayDarker")
                };
                l4.SetBinding(Xamarin.Forms.Label.TextProperty, "Empfaenger");
                // A childless BoxView with a height of 1.0 draws as a one-unit line between rows.
                var bv = new BoxView
                {
                    BackgroundColor = GetColor("BlueLight"),
                    HeightRequest = 1.0
                };
                // The bottom padding is zero, so the separator sits flush at the bottom edge of
                // the cell.
                var sl1 = new StackLayout
                {
                    Padding = new Thickness(16.0, 4.0, 16.0, 0.0),
                    Children = { s1, l3, l4, bv }
                };
                return new ViewCell { View = sl1 };
            });
        }

        private Color GetColor(string key)
        {
            // The cast throws InvalidCastException if the resource is not a Color, and a missing
            // key throws KeyNotFoundException.
            return (Color)Resources[key];
        }
    }
}
