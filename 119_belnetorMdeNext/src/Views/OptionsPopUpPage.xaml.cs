/*
 * A pop-up dialog page that builds its compiled XAML layout, then stores the caller's message in
 * the inherited Message property.
 */
using belnetor.Mde.Next.Controls;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views {
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class OptionsPopUpPage : DialogBasePopUpPage
    {
        public OptionsPopUpPage(string message)
        {
            InitializeComponent();

            Message = message;
        }
    }
}
