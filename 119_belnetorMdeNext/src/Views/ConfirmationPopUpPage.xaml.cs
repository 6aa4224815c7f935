/*
 * Popup page that builds its compiled XAML layout, then assigns the caller's message to the
 * inherited Message property.
 */
using belnetor.Mde.Next.Controls;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ConfirmationPopUpPage : DialogBasePopUpPage
    {
        public ConfirmationPopUpPage(string message)
        {
            InitializeComponent();
            // Set after InitializeComponent, so the XAML-built elements already exist.
            Message = message;
        }
    }
}
