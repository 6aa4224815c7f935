/*
 * Part of the App class: the constructor loads the class's compiled XAML, and a private helper
 * builds a DataTemplate for list rows that show a bold user name, a bold description and a
 * one-unit separator line. The template's factory runs once per cell created and reads its colors
 * from the application's Resources each time.
 */
using System.Net.Http;
using belnetor.Extensions.Http;
using belnetor.Mde.Next.Business.Session;
using belnetor.Mde.Next.ViewModels.Base;
using Microsoft.Extensions.Hosting;
using Plugin.NFC;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class App : Application
    {
        public App()
        {
            InitializeComponent();
        }

        private DataTemplate CreateUserItemTemplate()
        {
            // The lambda runs for every cell, so each row gets its own label and BoxView
            // instances, and the Resources lookups happen per cell.
            return new DataTemplate(() =>
            {
                var userNameLabel = new Label
                {
                    FontSize = 18,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = (Color)Resources["BlueDarkest"],
                    LineBreakMode = LineBreakMode.TailTruncation,
                    MinimumHeightRequest = 24,
                    HorizontalOptions = LayoutOptions.StartAndExpand
                };
                // The binding path resolves against the cell's BindingContext, the list item.
                userNameLabel.SetBinding(Label.TextProperty, "UserName");

                var descriptionLabel = new Label
                {
                    FontSize = 16,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = (Color)Resources["GrayDarker"],
                    LineBreakMode = LineBreakMode.TailTruncation
                };
                descriptionLabel.SetBinding(Label.TextProperty, "Description");

                var separator = new BoxView
                {
                    BackgroundColor = (Color)Resources["BlueLight"],
                    HeightRequest = 1
                };

                return new ViewCell
                {
                    View = new StackLayout
                    {
                        Padding = new Thickness(16, 8, 16, 0),
                        Spacing = 0,
                        Children =
                        {
                            userNameLabel,
                            descriptionLabel,
                            separator
                        }
                    }
                };
            });
        }
    }
}
