/*
 * Registers in the application's resources, under the key "CellHeaderTemplate", a data template
 * built in code for list cell headers. Each cell is a vertical stack with two horizontal rows of
 * bold labels bound to properties of the item, and a thin divider line below them. Colors are read
 * from other application resources while each cell is being built. Those keys must therefore exist
 * by then, or the lookup or the Color cast fails.
 */
using belnetor.Extensions.Data;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Data.Repositories;
using belnetor.Mde.Next.Resources;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using MvvmHelpers;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Xamarin.Forms.Xaml.Internals;

namespace belnetor.Mde.Next
{
    public partial class App : Application
    {

        /// <summary>
        /// Assigning to the indexer replaces any earlier entry with the same key, so calling this
        /// again only swaps the template.
        /// </summary>
        private void LoadDataTemplate()
        {
            // The factory runs for every cell the list creates, so each cell gets its own views
            // and reads the color resources at that moment.
            Resources["CellHeaderTemplate"] = new DataTemplate(() =>
            {
                var stackLayout = new StackLayout
                {
                    Spacing = 5,
                    Padding = new Thickness(16, 4)
                };

                var stackLayout1 = new StackLayout
                {
                    Orientation = StackOrientation.Horizontal,
                    Spacing = 5,
                };

                var labelSerialNumber = new Label { };
                // Bindings name properties by string, so a name that the bound item does not have
                // leaves the label empty and raises no error.
                labelSerialNumber.SetBinding(Label.TextProperty, "RessourceNummer");
                labelSerialNumber.FontSize = 18;
                labelSerialNumber.FontAttributes = FontAttributes.Bold;
                labelSerialNumber.TextColor = (Xamarin.Forms.Color)Resources["BlueDarkest"];
                labelSerialNumber.LineBreakMode = LineBreakMode.TailTruncation;
                stackLayout1.Children.Add(labelSerialNumber);

                var labelArticleNumber = new Label { };
                labelArticleNumber.SetBinding(Label.TextProperty, "Matchcode");
                labelArticleNumber.FontSize = 18;
                labelArticleNumber.FontAttributes = FontAttributes.Bold;
                labelArticleNumber.TextColor = (Xamarin.Forms.Color)Resources["BlueDarkest"];
                labelArticleNumber.LineBreakMode = LineBreakMode.TailTruncation;
                labelArticleNumber.MinimumHeightRequest = 24;
                // StartAndExpand gives this label the width left over in the row after the first
                // label takes its natural width, and tail truncation then shortens long text.
                labelArticleNumber.HorizontalOptions = LayoutOptions.StartAndExpand;
                stackLayout1.Children.Add(labelArticleNumber);

                stackLayout.Children.Add(stackLayout1);

                var stackLayout2 = new StackLayout
                {
                    Orientation = StackOrientation.Horizontal,
                    Spacing = 5,
                };

                // This row repeats the layout of the first row with smaller gray text, bound to
                // the "Ag" counterparts of the same properties.
                var labelSerialNumberAg = new Label { };
                labelSerialNumberAg.SetBinding(Label.TextProperty, "RessourceNummerAg");
                labelSerialNumberAg.FontSize = 16;
                labelSerialNumberAg.FontAttributes = FontAttributes.Bold;
                labelSerialNumberAg.TextColor = (Xamarin.Forms.Color)Resources["GrayDarker"];
                labelSerialNumberAg.LineBreakMode = LineBreakMode.TailTruncation;
                stackLayout2.Children.Add(labelSerialNumberAg);

                var labelArticleNumberAg = new Label { };
                labelArticleNumberAg.SetBinding(Label.TextProperty, "AGMatchcode");
                labelArticleNumberAg.FontSize = 16;
                labelArticleNumberAg.FontAttributes = FontAttributes.Bold;
                labelArticleNumberAg.TextColor = (Xamarin.Forms.Color)Resources["GrayDarker"];
                labelArticleNumberAg.LineBreakMode = LineBreakMode.TailTruncation;
                labelArticleNumberAg.MinimumHeightRequest = 24;
                labelArticleNumberAg.HorizontalOptions = LayoutOptions.StartAndExpand;
                stackLayout2.Children.Add(labelArticleNumberAg);

                stackLayout.Children.Add(stackLayout2);

                // A height of 1 makes this box a separator line under the two rows.
                var boxView = new BoxView
                {
                    BackgroundColor = (Color)Resources["BlueLight"],
                    HeightRequest = 1,
                };

                stackLayout.Children.Add(boxView);

                // The stack is wrapped in a ViewCell because a list takes cells rather than bare
                // layouts.
                return new ViewCell { View = stackLayout };
            });
        }
    }
}
