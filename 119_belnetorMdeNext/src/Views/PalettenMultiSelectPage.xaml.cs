/*
 * Page that binds the given view model and hands it a SetFocus callback, so the view model can ask
 * for keyboard focus on the filter entry.
 */
using belnetor.Mde.Next.ViewModels;
using System;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using belnetor.Mde.Next.Behaviors;
using belnetor.Mde.Next.Resources;
using Xamarin.Essentials;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class PalettenMultiSelectPage : ContentPage
    {
        public PalettenMultiSelectPage(PalettenMultiSelectViewModel vm)
        {
            InitializeComponent();

            BindingContext = vm;

            vm.SetFocus = async (_) =>
            {
#pragma warning disable S2325 // Methoden und Eigenschaften, die nicht auf der Instanz aufbauen, müssen sich als statisch kennzeichnen lassen
                // Tries up to three times, 150 ms apart (at most about 450 ms), stopping early
                // once the entry reports focus.
                for (int i = 0; i < 3; i++)
                {
                    await Task.Delay(150);
                    if (FilterEntry.IsFocused)
                        break;

                    // Focus is marshalled to the main thread because code after the await may
                    // resume elsewhere.
                    Device.BeginInvokeOnMainThread(() => FilterEntry.Focus());
                }
#pragma warning restore S2325 // Methoden und Eigenschaften, die nicht auf der Instanz aufbauen, müssen sich als statisch kennzeichnen lassen
            };
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();

            // Focus is requested each time the page appears, separately from SetFocus.
            FilterEntry.Focus();
        }
    }
}
