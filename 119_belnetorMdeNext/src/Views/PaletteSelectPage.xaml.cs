/*
 * Binds the page to a palette-select view model and keeps the filter entry focused, both when the
 * page appears and whenever the view model calls its SetFocus delegate.
 */
using belnetor.Mde.Next.ViewModels;
using System;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class PaletteSelectPage : ContentPage
    {
        public PaletteSelectPage(PaletteSelectViewModel vm)
        {
            InitializeComponent ();
            BindingContext = vm;
            // The delegate ignores its argument and makes up to three attempts, each waiting 150
            // ms before checking, so a focus request that does not take at once is repeated on the
            // main thread.
            vm.SetFocus = async _ =>
            {
               for(var i=0; i<3; i++)
                {
                    await Task.Delay(150);
                    // Stops as soon as the entry reports focus; otherwise the last attempt ends
                    // after about 450 ms.
                    if (FilterEntry.IsFocused) break;
                    Device.BeginInvokeOnMainThread(() => FilterEntry.Focus());
                }
            };
        }
        protected override void OnAppearing()
        {
            base.OnAppearing();
            FilterEntry.Focus();
        }


    }
}
