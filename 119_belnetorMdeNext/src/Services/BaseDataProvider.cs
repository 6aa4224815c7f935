/*
 * Shared base for the data services. It keeps the navigation object it is given and resolves the
 * settings, HTTP and dialog services from Startup.ServiceProvider as each instance is created.
 * Startup.ServiceProvider must therefore be set up before any service is constructed. Callers set
 * Title and Title2, which ArtikelService.LookupAsync uses as list captions.
 */
using belnetor.Extensions.Http;
using belnetor.Mde.Next.Data.Services;
using Microsoft.Extensions.DependencyInjection;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Services
{
    public abstract class BaseDataProvider
    {
        protected readonly INavigation Navigation;

        public string Title { get; set; }
        public string Title2 { get; set; }

        protected ISettingsService SettingsService { get; } = Startup.ServiceProvider.GetService<ISettingsService>();
        protected IHttpRequestProvider HttpRequestProvider { get; } = Startup.ServiceProvider.GetService<IHttpRequestProvider>();
        public IDialogService DialogService { get; } = Startup.ServiceProvider.GetService<IDialogService>();

        protected BaseDataProvider(INavigation navigation)
        {
            Navigation = navigation;
        }
    }
}
