/*
 * Shared base for the data providers. It keeps the INavigation that lookup pages are pushed on,
 * and resolves the settings, HTTP request and dialog services from Startup.ServiceProvider when a
 * provider is constructed.
 */
using belnetor.Extensions.Http;
using belnetor.Mde.Next.Data.Services;
using belnetor.Mde.Next.Services;
using Microsoft.Extensions.DependencyInjection;
using Xamarin.Forms;

namespace belnetor.Mde.Next.DataProviders
{
    /// <summary>
    /// Base-class for data providers
    /// - Title, Title2: Titles for searchpages
    /// </summary>
    public class BaseDataProvider
    {
        public string Title { get; set; }
        public string Title2 { get; set; }
        /// <summary>
        /// GetService returns null for an unregistered service, so the services must be registered
        /// before any provider is created.
        /// </summary>
        protected ISettingsService SettingsService { get; } = Startup.ServiceProvider.GetService<ISettingsService>();
        protected IHttpRequestProvider HttpRequestProvider { get; } = Startup.ServiceProvider.GetService<IHttpRequestProvider>();
        public IDialogService DialogService { get; } = Startup.ServiceProvider.GetService<IDialogService>();

        /// <summary>
        /// Supplied by the constructor; derived providers push and pop their selection pages on
        /// this navigation.
        /// </summary>
        protected readonly INavigation Navigation;
        public BaseDataProvider(INavigation navigation)
        {
            this.Navigation = navigation;
        }
    }
}
