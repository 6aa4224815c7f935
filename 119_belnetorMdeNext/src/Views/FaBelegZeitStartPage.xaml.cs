/*
 * Binds the page to the given view model and moves keyboard focus to the faBelegPosition entry,
 * both when the view model calls SetFocus and when the page appears with no position set.
 */
using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Controls;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class FaBelegZeitStartPage
    {
        public FaBelegZeitStartPage(PpsZeiterfassungViewModel vm)
        {
            InitializeComponent();
            this.BindingContext = vm;
            // The delegate ignores its argument and always focuses the same entry.
            vm.SetFocus = s => this.faBelegPosition.Focus();
        }

        /// <summary>
        /// greift die Eingabe ab, wenn sie direkt auf der Seite ist
        /// </summary>
        protected override void OnAppearing()
        {
            base.OnAppearing();
            var vm = this.BindingContext as PpsZeiterfassungViewModel;
            // Any other binding-context type skips the focus step.
            if (vm == null) return;

            // Focus is taken only while no position is set, so an already filled position is not
            // refocused.
            if (vm.FaBelegPosition == null) this.faBelegPosition.Focus();
        }
    }
}
