/*
 * Chooses which input field on the position-entry page gets keyboard focus, either from an
 * explicit focus key or by working out the next missing value from the view model, then focuses it
 * and selects its text. It also pulses a shopping-cart grid for the active hand mode, and sends
 * back navigation through the page's back-button handler. The methods share only the page's named
 * controls and the view model passed in.
 */
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.ViewModels;
using Rg.Plugins.Popup.Exceptions;
using Rg.Plugins.Popup.Extensions;
using Rg.Plugins.Popup.Services;
using System;
using System.Threading.Tasks;
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class ErfassungPositionenPage : AndroidBackButtonContentPage
    {
        private void FocusEntry(PositionErfassungViewModel vm, string focus)
        {
            IconedEntry entry = null;
            // An empty or unknown key leaves entry null, so the choice falls through to the view
            // model.
            if (!string.IsNullOrEmpty(focus))
            {
                if (focus == "NVEFocus") entry = VENummerEntry;
                if (focus == "LagerFocus") entry = LagerPlatzEntry;
                if (focus == "MengeFocus") entry = MengeEntry;
            }

            if (entry == null)
            {
                // Stock keeping counts as on when no article is loaded; only an article that
                // explicitly disables it turns it off.
                bool lagerfuehrung = true;
                if (vm.MdeBelegPosition?.ArtikelItem != null && !vm.MdeBelegPosition.ArtikelItem.LagerfuehrungBool)
                    lagerfuehrung = false;

                bool vorschlagLagerplatz = vm.MdeBuilder?.MdeBelegart?.VorschlagLagerplatzBool ?? false;
                bool ohneLagerplatz = string.IsNullOrEmpty(vm.Kurzbezeichnung) && lagerfuehrung;

                // The storage location wins when it is missing and no location is suggested, or
                // when it is missing and a VE number is already set. Otherwise a missing VE number
                // wins, and quantity is the fallback. Example: empty Kurzbezeichnung, suggestion
                // on and empty VENummer gives VENummerEntry.
                if (ohneLagerplatz && !vorschlagLagerplatz)
                    entry = LagerPlatzEntry;
                else if (ohneLagerplatz && !string.IsNullOrEmpty(vm.VENummer))
                    entry = LagerPlatzEntry;
                else if (string.IsNullOrEmpty(vm.VENummer))
                    entry = VENummerEntry;

                if (entry == null)
                    entry = MengeEntry;
            }

            // An entry that already has focus is left alone, so its cursor and selection are kept.
            if (entry != null && !entry.IsFocused)
            {
                entry.Focus();
                // Cursor and selection are set in a later main-thread pass, after the focus
                // change, and the whole text is selected so typing replaces it.
                Device.BeginInvokeOnMainThread(() =>
                {
                    entry.entryElement.CursorPosition = 0;
                    if (!string.IsNullOrWhiteSpace(entry.entryElement.Text))
                        entry.entryElement.SelectionLength = entry.entryElement.Text.Length;
                });
            }
        }

        private async Task AnimateShoppingCartAsync(PositionErfassungViewModel vm)
        {
            // The two checks are independent, so if both flags are set the left grid pulses first,
            // then the right one, each taking 500 ms.
            if (vm.MdeUserHandModeLeft)
            {
                await shoppingCartLeftHandGrid.ScaleTo(2d, 250u);
                await shoppingCartLeftHandGrid.ScaleTo(1d, 250u);
            }
            if (vm.MdeUserHandModeRight)
            {
                await shoppingCartRightHandGrid.ScaleTo(2d, 250u);
                await shoppingCartRightHandGrid.ScaleTo(1d, 250u);
            }
        }

        private void NavigateBack() => OnBackButtonPressed();
    }
}
