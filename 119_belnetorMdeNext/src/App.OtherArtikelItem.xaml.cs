/*
 * Builds part of the shared App class: static accessors that read environment variables on each
 * access or pass through to ModelParam, plus a code-built list row template. The template factory
 * stacks three bound labels and a divider line into a ViewCell, taking colours from the App
 * resource dictionary when each cell is created.
 */
using belnetor.Mde.Next.Data.Dv;
using belnetor.Mde.Next.Data.Dv.Base;
using belnetor.Mde.Next.Model;
using belnetor.Mde.Next.Service;
using belnetor.Mde.Next.View;
using belnetor.Mde.Next.ViewModel;
using belnetor.Mde.Next.ViewModel.BackShop;
using belnetor.Mde.Next.ViewModel.Enum;
using belnetor.Mde.Next.Resources;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Xamarin.Essentials;
using System;
using Microsoft.Extensions.Http;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.DependencyInjection;
using System.Net.Http;
using NavigationService = belnetor.Mde.Next.Service.NavigationService;
using belnetor.Utils.Extensions;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Configuration;
using NodaTime;

namespace belnetor.Mde.Next
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class App : Application
    {
        #region static Services

        /// <summary>
        /// Read from the environment on every access, not cached, so a change to
        /// BELNETOR_HTTPCLIENT_ENSAPI is seen on the next read; null when the variable is unset.
        /// </summary>
        public static string? HttpClientNameEns => Environment.GetEnvironmentVariable("BELNETOR_HTTPCLIENT_ENSAPI");

        #endregion

        #region deprecated

        /// <summary>
        /// Both get and set pass straight to ModelParam, so this name and
        /// ModelParam.E18AssemblyIdInit always show the same value; App keeps no copy.
        /// </summary>
        [Obsolete("Deprecated with v1.2.0, remove after RC1")]
        public static string? E18AssemblyIdInit { get => ModelParam.E18AssemblyIdInit; set => ModelParam.E18AssemblyIdInit = value; }

        /// <summary>
        /// Same pass-through to ModelParam as E18AssemblyIdInit, so a write through either name is
        /// seen by both.
        /// </summary>
        [Obsolete("Deprecated with v1.2.0, remove after RC1")]
        public static string? E18UserName { get => ModelParam.E18UserName; set => ModelParam.E18UserName = value; }

        /// <summary>
        /// Like HttpClientNameEns, this is re-read on every access and is null when
        /// BELNETOR_REST_IMG_URL is unset.
        /// </summary>
        [Obsolete("Deprecated with v1.2.0, remove after RC1")]
        public static string? BaseUrlImage => Environment.GetEnvironmentVariable("BELNETOR_REST_IMG_URL");
        #endregion

        #region templates

        /// <summary>
        /// Each call makes a new template. Its factory runs once per cell the list creates, so rows
        /// never share controls.
        /// </summary>
        private DataTemplate CreateArtikelItemTemplate()
        {
            // The Resources lookups run inside this lambda, when a cell is built. A missing key or
            // a non-Color value throws then, not when the template is made.
            return new DataTemplate(() =>
            {
                // Spacing 0 puts the rows of text directly against each other. The padding is 16
                // on the left and right and 4 on the top and bottom.
                var layout = new StackLayout
                {
                    Spacing = 0,
                    Padding = new Thickness(16, 4)
                };

                var artikelnummerLabel = new Label
                {
                    FontSize = 18,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = (Color)Resources["BlueDarkest"],
                    LineBreakMode = LineBreakMode.TailTruncation,
                    MinimumHeightRequest = 24,
                    HorizontalOptions = LayoutOptions.StartAndExpand
                };
                // The path is resolved against the cell's BindingContext, which is the list item.
                // If the item has no such property, the label stays empty.
                artikelnummerLabel.SetBinding(Label.TextProperty, "Artikelnummer");
                layout.Children.Add(artikelnummerLabel);

                // Styled exactly like the Artikelnummer label, so the two top lines look alike.
                var matchcodeLabel = new Label
                {
                    FontSize = 18,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = (Color)Resources["BlueDarkest"],
                    LineBreakMode = LineBreakMode.TailTruncation,
                    MinimumHeightRequest = 24,
                    HorizontalOptions = LayoutOptions.StartAndExpand
                };
                matchcodeLabel.SetBinding(Label.TextProperty, "Matchcode");
                layout.Children.Add(matchcodeLabel);

                // Smaller and gray, with no minimum height, so it reads as secondary text.
                var auspraegungLabel = new Label
                {
                    FontSize = 16,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = (Color)Resources["GrayDarker"],
                    LineBreakMode = LineBreakMode.TailTruncation
                };
                auspraegungLabel.SetBinding(Label.TextProperty, "AuspraegungText");
                layout.Children.Add(auspraegungLabel);

                // A box 1 unit high, added last, draws the divider under each row.
                var separator = new BoxView
                {
                    BackgroundColor = (Color)Resources["BlueLight"],
                    HeightRequest = 1
                };
                layout.Children.Add(separator);

                // Wraps the layout in a ViewCell, because a ListView item template must produce a
                // Cell.
                return new ViewCell { View = layout };
            });
        }

        #endregion
    }

}
