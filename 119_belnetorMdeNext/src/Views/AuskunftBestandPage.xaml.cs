/*
 * Xamarin.Forms page that takes its view model as the binding context and moves keyboard focus to
 * ArtikelEntry's inner entry each time the page appears.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.ViewModels;


namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class AuskunftBestandPage : ContentPage
    {

        public AuskunftBestandPage(AuskunftBestandViewModel vm)
        {
            InitializeComponent();

            BindingContext = vm;
        }


        protected override void OnAppearing()
        {
            base.OnAppearing();
            // This runs on every appearance, including a return from another page, so input always
            // starts in this field.
            ArtikelEntry.entryElement.Focus();
        }


    }
} 
