/*
 * Builds a popup dialog from its compiled XAML, then assigns the caller's message to Message.
 */
using System;
using Rg.Plugins.Popup.Services;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Rg.Plugins.Popup;
using Xamarin.CommunityToolkit.UI.Views;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class DialogOptionsPopUp : DialogBasePopUp
    {
        public DialogOptionsPopUp(String message)
        {
            InitializeComponent();

            // Assigned after InitializeComponent, so the elements built from the XAML already
            // exist when Message is set.
            this.Message = message;

        }

    }
}
