/*
 * Builds the app's startup state: it initializes components and Startup, then makes AppResources
 * follow the runtime culture, and shows MainFlyoutPage. One UserActivityService is started with 0
 * on start and resume and stopped on sleep, and ResetInactivityTimer resets its timer.
 */
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Views;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next
{
    public partial class App : Application
    {
        /// <summary>
        /// Created once in the constructor, so it exists before OnStart runs and is shared by every
        /// lifecycle handler and the public property.
        /// </summary>
        private readonly UserActivityService _userActivitySrv;
		public App()
		{
			InitializeComponent();
			Startup.Init();
            _userActivitySrv = new UserActivityService();

			// Needed to switch Languages at runtime
			Xamarin.CommunityToolkit.Helpers.LocalizationResourceManager.Current.PropertyChanged +=
				(_, __) => AppResources.Culture = Xamarin.CommunityToolkit.Helpers.LocalizationResourceManager.Current.CurrentCulture;

			// This allows us to use ResourceManager for Languages vs just Resource.resx
			Xamarin.CommunityToolkit.Helpers.LocalizationResourceManager.Current.Init(AppResources.ResourceManager);

			MainPage = new MainFlyoutPage();
		}

        public UserActivityService UserActivityService => _userActivitySrv;

        protected override void OnStart()
        {
            _userActivitySrv.Start(0);
        }

        protected override void OnSleep()
        {
            // Paired with Start(0) in OnResume, so each sleep and resume cycle stops and restarts
            // the same service instance.
            _userActivitySrv.Stop();
        }

        protected override void OnResume()
        {
            _userActivitySrv.Start(0);
        }

        public void ResetInactivityTimer()
        {
            _userActivitySrv.ResetTimer();
        }
    }
}
