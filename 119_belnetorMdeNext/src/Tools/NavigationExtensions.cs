/*
 * Navigation helpers that push a list page and wait for the user's choice. Each method awaits the
 * closed task of the page or view model and casts its result to T. The two list variants take
 * either a loader function or a ready list.
 */
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Views;
using System.Collections;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Tools
{
    public static class NavigationExtensions
    {
        public static async Task<T> NavigateToList<T>(this INavigation naviation, string title, DataTemplate dataTemplate, System.Func<Task<IList>> dataRequestFunction)
        {
            var page = new ListViewPage(title, dataTemplate, dataRequestFunction);
            await naviation.PushAsync(page);
            return (T)await page.ListClosedTask;
        }

        public static async Task<T> NavigateToList<T>(this INavigation naviation, string title, DataTemplate dataTemplate, IList items)
        {
            var page = new ListViewPage(title, dataTemplate, items);
            await naviation.PushAsync(page);
            return (T)await page.ListClosedTask;
        }

        /// <summary>
        /// Data is loaded before the page is pushed. With autoReturnIfOneDataRecord set and exactly
        /// one record, that record is returned and the page is never shown.
        /// </summary>
        public static async Task<T> NavigateToListSearchable<T>(this INavigation navigation, SelectItemBaseViewModel<T> viewModel, bool autoReturnIfOneDataRecord = false, int autoRefreshIntervall = 0)
        {
            var page = new SearchableSelectItemPage(viewModel, autoRefreshIntervall);

            await viewModel.GetDataCommand.ExecuteAsync();
            if (autoReturnIfOneDataRecord && viewModel.Data.Count() == 1)
            {
                return viewModel.Data.FirstOrDefault();
            }

            await navigation.PushAsync(page);
            // Focus is requested only after the awaited push has put the page on the navigation
            // stack.
            viewModel.SetFocus.Invoke(null);
            return (T)await viewModel.ClosedTask;
        }
    }
}
