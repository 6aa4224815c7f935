/*
 * A Xamarin.Forms page that lists a document's positions from its view model, scrolls to the entry
 * for the document's last position when it appears, and lets only the first hardware back press
 * through.
 */
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.ViewModels;
using System.Linq;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class BelegPositionenPage : ContentPage
    {
        /// <summary>
        /// Set on the first back press and never reset, so this page instance swallows every later
        /// press.
        /// </summary>
        private bool backPressed = false;

        public BelegPositionenPage(BelegPositionenViewModel vm)
        {
            InitializeComponent();
            this.BindingContext = vm;
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
            // select last Item
            var vm = BindingContext as BelegPositionenViewModel;
            var lastPos = vm.MdeBuilder.MdeBeleg.Positionen.LastOrDefault();

            // Only the first shown group is searched; without a group or a matching entry, nothing
            // scrolls.
            var group = vm.MdeBelegPositionsGroupsShown.FirstOrDefault();
            if (group == null) return;
            var item = group.FirstOrDefault(a => a.MdeBelegPosition == lastPos);
            if (item == null) return;

            this.list.ScrollTo(item, ScrollToPosition.Center, true);
        }

        protected override bool OnBackButtonPressed()
        {
            // single es passiert immer doppelt
            if (this.backPressed) return true;
            // Returning true in the earlier branch marks the press as handled, which stops the
            // repeated event from navigating again.
            this.backPressed = true;
            return base.OnBackButtonPressed();
        }

    }
}
