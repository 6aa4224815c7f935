/*
 * Compiles the assembly's XAML at build time and builds the app object, which loads its own XAML
 * and then shows the shell as the first page.
 */
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Http;
using belnetor.Extensions.Http;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Data.Services;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

[assembly: XamlCompilation(XamlCompilationOptions.Compile)]
namespace belnetor.Mde.Next
{
    public partial class App : Application
    {
        public App()
        {
            // Runs before AppShell is created, so resources loaded from the App XAML already exist
            // when the shell uses them.
            InitializeComponent();

            MainPage = new AppShell();
        }
    }
 }
