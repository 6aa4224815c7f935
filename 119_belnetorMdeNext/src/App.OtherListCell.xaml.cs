/*
 * Sets up the application's root page and builds list cell templates. The constructor loads the
 * XAML and shows an AppShell, and OnStart swaps in a fresh AppShell. Both template helpers share
 * one layout builder and differ only in the property path the label binds to.
 */
using System.Net.Http;

using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Http;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Xamarin.Essentials;
using Rg.Plugins.Popup.Services;

using belnetor.Extensions.Data;
using belnetor.Extensions.Data.Sqlite;
using belnetor.Extensions.DataSync;
using belnetor.Extensions.Http;

using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Views;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Data.Repository;
using belnetor.Mde.Next.Data.Repository.Sqlite;
using belnetor.Mde.Next.Data.DataSync;
using Plugin.Connectivity;
using belnetor.Mde.Next.Resources;

namespace belnetor.Mde.Next
{
    public partial class App : Application
    {
        public App()
        {
            // Loads the application's XAML resource dictionary, which the cell templates later
            // read colors from.
            InitializeComponent();

            MainPage = new AppShell();
        }

        protected override void OnStart()
        {
            // Replaces the shell created in the constructor, so state held by that first instance
            // is not carried over.
            MainPage = new AppShell();
        }

        protected override void OnSleep()
        {
        }

        protected override void OnResume()
        {
        }

        private DataTemplate CreateNameCellTemplate()
        {
            return CreateListCellTemplate("Name");
        }

        private DataTemplate CreateBezeichnungCellTemplate()
        {
            return CreateListCellTemplate("Bezeichnung");
        }

        private DataTemplate CreateListCellTemplate(string bindingPath)
        {
            // The factory runs once per created cell, so each cell gets its own label, layouts and
            // separator.
            return new DataTemplate(() =>
            {
                // Colors are fetched by key and cast; a missing key or a non-Color value throws
                // when a cell is built.
                var label = new Label
                {
                    TextColor = (Color)Resources["BlueDarkest"],
                    FontSize = 18,
                    FontAttributes = FontAttributes.Bold
                };
                // The path resolves against each cell's BindingContext; for example, "Name" shows
                // the item's Name property.
                label.SetBinding(Label.TextProperty, bindingPath);

                var textLayout = new StackLayout
                {
                    Padding = new Thickness(0, 6)
                };
                textLayout.Children.Add(label);

                var separator = new BoxView
                {
                    BackgroundColor = (Color)Resources["BlueLight"],
                    HeightRequest = 1
                };

                var cellLayout = new StackLayout
                {
                    Padding = new Thickness(16, 4)
                };
                cellLayout.Children.Add(textLayout);
                cellLayout.Children.Add(separator);

                return new ViewCell { View = cellLayout };
            });
        }
    }
}
