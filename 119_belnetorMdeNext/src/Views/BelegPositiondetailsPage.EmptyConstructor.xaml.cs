/*
 * Declares part of the tabbed page's partial class, adding a parameterless constructor.
 */
using Microsoft.Extensions.Logging;
using belnetor.Extensions.Data;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views {
    #region Tabs

    /// <summary>
    /// Interaction logic for BelegPositiondetailsPage.xaml
    /// </summary>

    public partial class BelegPositiondetailsPage : TabbedPage {
        /// <summary>
        /// The body is empty, so creating the page runs only the base TabbedPage constructor.
        /// </summary>
        public BelegPositiondetailsPage() {
        }
    }
    #endregion
}
