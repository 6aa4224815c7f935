using Microsoft.Extensions.Configuration;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next
{
    using belnetor.Mde.Next.Services;
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class App : Xamarin.Forms.Application
    {
    }
}
