using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Resources
{
    /// <summary>
    /// Resource class to define control templates for <see cref="Xamarin.Forms.ContentPage"/>
    /// </summary>
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class LayoutResources
    {
    }
}
