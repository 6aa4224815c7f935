using System;
using belnetor.Extensions.Data;
using belnetor.Mde.Next.ViewModels;

using Microsoft.Extensions.DependencyInjection;
using Xamarin.Forms;

using belnetor.Mde.Next.Resources;
using Plugin.Connectivity;

namespace belnetor.Mde.Next.Views
{
    public partial class BelegPositiondetailsPage : TabbedPage
    {
        #region Initialization

        /// <summary>
        /// Tab switch handler: it is async void, so it runs without being awaited by the framework,
        /// and any exception escaping it would be unobservable. That is why all loading is wrapped
        /// in the try block below.
        /// </summary>
        async void OnCurrentPageChanged(object sender, EventArgs args)
        {
#if OTHER_VERSION // PrepareCurrentPage exists nowhere
            PrepareCurrentPage();
#endif

            if (CurrentPage == null) return;

            try
            {
                // Tabs are matched by their localized caption, so each tab's title must equal the
                // matching resource string exactly. A tab whose title matches none of these loads
                // nothing.
                if (CurrentPage.Title == AppResources.ArtikelInfoCaptionAeltestesMhd) await InitDataAeltestesMhd();
                if (CurrentPage.Title == AppResources.ArtikelInfoCaptionAeltesteSerienNr) await InitDataAeltesteSerienNr();
                if (CurrentPage.Title == AppResources.ArtikelInfoCaptionLagerbestand) await InitLagerbestand();
                if (CurrentPage.Title == AppResources.ArtikelInfoCaptionPalettenbestand) await InitPalettenbestand (false);
                if (CurrentPage.Title == AppResources.ArtikelInfoCaptionPalettenbestandVater) await InitPalettenbestand(true);
                if (CurrentPage.Title == AppResources.ArtikelInfoCaptionPicture) await InitPictures();
                if (CurrentPage.Title == AppResources.ArtikelInfoCaptionChargenErfasst) InitChargenMdeBelegPosition();
                if (CurrentPage.Title == AppResources.ArtikelInfoCaptionSerienNrErfasst) InitSeriennummernMdeBelegPosition();

            }
            catch (Exception ex)
            {
                // Errors are shown through a fresh view model instance, so only the exception
                // message reaches the user.
                MdeBaseViewModel m = new MdeBaseViewModel();
                m.ShowError(ex.Message);
            }
        }
        #endregion
    }
}
