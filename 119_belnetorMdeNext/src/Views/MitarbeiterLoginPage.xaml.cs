/*
 * Page that binds the given view model in its constructor and, each time it appears, moves
 * keyboard focus to txtNummer's entryElement.
 */
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.ViewModels;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class MitarbeiterLoginPage : ContentPage
    {
        public MitarbeiterLoginPage(MitarbeiterLoginViewModel vm)
        {
            InitializeComponent();
            // InitializeComponent runs first so the controls built from XAML exist before their
            // bindings resolve against the view model.
            BindingContext = vm;
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
            txtNummer.entryElement.Focus();
        }
    }
}
