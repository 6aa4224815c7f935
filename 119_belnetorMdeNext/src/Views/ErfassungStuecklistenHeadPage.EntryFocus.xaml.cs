/*
 * Moves keyboard focus on this page to the article number entry or the quantity entry, chosen by a
 * request string or else by the view model, and then selects any text already in it so that typing
 * overwrites it.
 */
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.ViewModels;
using Microsoft.Extensions.Logging;
using Rg.Plugins.Popup.Services;
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class ErfassungStuecklistenHeadPage : AndroidBackButtonContentPage
    {
        private void FocusEntry(ErfassungStuecklistenHeadViewModel vm, string focusRequest)
        {
            IconedEntry entry = null;
            if (!string.IsNullOrEmpty(focusRequest))
            {
                if (focusRequest == "ArtikelFocus") entry = ArtikelnummerEntry;
                if (focusRequest == "MengeFocus") entry = MengeEntry;
            }
            // An unknown or missing request falls back to the article entry while the article
            // number is empty, and to the quantity entry otherwise.
            if (entry == null)
            {
                if (string.IsNullOrEmpty(vm.Artikelnummer)) entry = ArtikelnummerEntry;
                if (entry == null) entry = MengeEntry;
            }
            // An entry that already has focus is left alone, so its current selection is kept.
            if (entry != null && !entry.IsFocused)
            {
                entry.Focus();
                // Queued on the main thread so that the cursor and selection are set after the
                // Focus call has returned.
                Device.BeginInvokeOnMainThread(() =>
                {
                    entry.entryElement.CursorPosition = 0;
                    if (!string.IsNullOrWhiteSpace(entry.entryElement.Text))
                        entry.entryElement.SelectionLength = entry.entryElement.Text.Length;
                });
            }
        }

        private void HandleBackButton() => OnBackButtonPressed();
    }
}
