/*
 * Builds the page from its XAML, then sets DetailsPageState from the inventory mode of the bound
 * view model.
 */
using belnetor.Mde.Next.ViewModels;
using Newtonsoft.Json.Linq;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class MdeBelegInfoPage : ContentPage
    {
        public MdeBelegInfoPage()
        {
            InitializeComponent();

            // Runs after InitializeComponent so that the XAML-built page is in place when the
            // state is chosen.
            RecalculateState();
        }

        private void RecalculateState()
        {
            // DetailsPageState stays unchanged if the binding context is not an MdeBelegViewModel,
            // and also for any mode other than the two cases below.
            if (BindingContext is MdeBelegViewModel viewModel)
            {
                switch (viewModel.CurrentMode)
                {
                    case MdeBelegViewModel.InventoryMode.Localised:
						{
							DetailsPageState = DetailsLocalizedState;
						}
                        break;

                    case MdeBelegViewModel.InventoryMode.Global:
						{
							DetailsPageState = DetailsGlobalState;
						}
                        break;
                }
            }
        }
    }
}
