/*
 * Code-behind for a Xamarin.Forms page bound to an ErfassungStuecklistenHeadViewModel. It gives
 * the view model a focus callback that picks either the article-number entry or the quantity
 * entry. It handles the back button by asking the view model's builder to cancel the document
 * before popping the page. On each appearance it runs the static toolbar hook, pauses briefly,
 * tints the bar from the target position's hex colour and moves focus through that callback.
 */
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.ViewModels;
using System;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using System.CodeDom.Compiler;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]

    public partial class ErfassungStuecklistenHeadPage : AndroidBackButtonContentPage
    {
        public static Action AndroidActionRegisterToolbar { get; set; }

        public ErfassungStuecklistenHeadPage(ErfassungStuecklistenHeadViewModel vm)
        {
            initialIconedEntry = null;
            initialFocus = true;
            
            InitializeComponent();
            BindingContext = vm;
            
            // Any key other than "ArtikelFocus" or "MengeFocus", including null, falls through to
            // the default choice below.
            vm.SetFocus = new Action<string>(s =>
            {
                IconedEntry entry = null;
                if (!string.IsNullOrEmpty(s))
                {
                    if (s == "ArtikelFocus")
                        entry = ArtikelnummerEntry;
                    if (s == "MengeFocus")
                        entry = MengeEntry;
                }

                if (entry == null)
                {
                    // wenn keine Stueckliste vorhanden ist
                    if (String.IsNullOrEmpty(vm.Artikelnummer))
                        entry = ArtikelnummerEntry;

                    // With an article number already present, the quantity field gets the focus.
                    if (entry == null)
                        entry = MengeEntry;
                }

                if (entry != null && !entry.IsFocused)
                {
                    entry.Focus();
                    // Cursor and selection are set in a later main-thread pass after Focus, so
                    // that any existing text ends up fully selected.
                    Device.BeginInvokeOnMainThread(() =>
                    {
                        entry.entryElement.CursorPosition = 0;
                        if (!string.IsNullOrWhiteSpace(entry.entryElement.Text))
                            entry.entryElement.SelectionLength = entry.entryElement.Text.Length;
                    });
                }
            });

            if (EnableBackButtonOverride)
            {
                CustomBackButtonAction = () => OnBackButtonPressed();
            }
        }
        
        IconedEntry initialIconedEntry = null;
        bool initialFocus = true;

		protected override bool OnBackButtonPressed()
		{
            var vm = (ErfassungStuecklistenHeadViewModel)BindingContext;

            var result = true;
            Device.BeginInvokeOnMainThread(async () =>
            {
                result = await vm.MdeBuilder.CancelBeleg(false);
                // The bar colour is reset only when the document is cancelled and the page closes.
                if (result)
                {
                    vm.ChangeBarBackgroundColor(null);
				    await Navigation.PopAsync();
                }
            });
            // Returning true at once stops the default back navigation, and the page closes only
            // through the PopAsync above, once CancelBeleg reports true.
            return true;
		}

		protected override async void OnAppearing()
        {
            base.OnAppearing();

            AndroidActionRegisterToolbar?.Invoke();

            // initialFocus is cleared on the first appearance, so this focus call can run at most
            // once per page instance.
            if (initialFocus && initialIconedEntry != null)
                initialIconedEntry.Focus();
            initialFocus = false;
            initialIconedEntry = null;

            if (BindingContext is ErfassungStuecklistenHeadViewModel vm)
            {
                await Task.Delay(100);

                // Null is passed when there is no position or no target position, the same value
                // the back handler uses to reset the bar.
                string color = vm.MdeBelegPosition != null && vm.MdeBelegPosition.SollBelegPosition != null ? vm.MdeBelegPosition.SollBelegPosition.FarbeIdHex : null;
                vm.ChangeBarBackgroundColor(color);

                // A null key makes the callback focus the article number if it is empty, and the
                // quantity otherwise.
                vm.SetFocus(null);
            }
        }
    }
}
