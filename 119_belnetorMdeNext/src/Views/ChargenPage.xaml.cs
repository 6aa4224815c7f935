/*
 * Page showing a grouped list bound to a ChargeBestandViewModel: the back button goes through the
 * view model's Cancel before leaving, the ChargeFilter entry gets focus on appearing, and a tapped
 * cell's Menge entry gets focus.
 */
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.ViewModels;
using System;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views {
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ChargenPage : ContentPage {
        #region Constructor
        public ChargenPage(ChargeBestandViewModel vm) {
            InitializeComponent();
            // the group header cell of ChargenPage.GroupHeader
            list.GroupHeaderTemplate = new DataTemplate(new GroupHeaderTemplateLoader { root = this }.LoadDataTemplate);
            BindingContext = vm;
        }
        #endregion

        #region Methods
        protected override bool OnBackButtonPressed() {
            var vm = (ChargeBestandViewModel)BindingContext;
            var result = true;
            Device.BeginInvokeOnMainThread(async () => {
                result = await vm.Cancel();
                if (result) {
                    await Navigation.PopAsync();
                }
            });
            // Returning true always stops the default back navigation; the page is popped later,
            // on the main thread, only if Cancel returns true.
            return true;
        }

        protected override void OnAppearing() {
            base.OnAppearing();
            ChargeFilter.Focus();
        }
        #endregion

        #region Handler
        private async void ViewCell_Tapped(object sender, EventArgs e) {
            // Waits one second before focusing; a cell without a Menge entry is left unchanged.
            await Task.Delay(1000);
            Device.BeginInvokeOnMainThread(() => {
                var viewCell = (ViewCell)sender;
                var menge = viewCell.FindByName<IconedEntry>("Menge");
                menge?.Focus();
            });
        }
        #endregion
    }
}
