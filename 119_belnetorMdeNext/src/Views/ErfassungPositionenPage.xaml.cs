/*
 * Screen for entering document positions. The constructor binds the view model and gives it two
 * callbacks: one picks which entry field gets focus and selects its text, and one pulses the
 * shopping cart grid for the active hand mode when a position is created. On appearing, the page
 * runs a static toolbar hook, waits briefly, colours the bar from the target position and asks the
 * view model to focus the next field. The back button opens the document cancel flow, and the page
 * closes only when the cancel is confirmed.
 */
using System;
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.Data;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ErfassungPositionenPage : AndroidBackButtonContentPage
    {
        public static System.Action AndroidActionRegisterToolbar { get; set; }
        public ErfassungPositionenPage(ViewModels.PositionErfassungViewModel vm)
        {
            InitializeComponent();

            BindingContext = vm;


            initialIconedEntry = null;
            initialFocus = true;

            // The keys NVEFocus, LagerFocus and MengeFocus pick a field directly; any other value,
            // null included, falls through to the rules below.
            vm.SetFocus = new Action<string>(s =>
            {

                IconedEntry entry = null;
                if (!String.IsNullOrEmpty(s))
                {
                    if (s == "NVEFocus") entry = this.VENummerEntry;
                    if (s == "LagerFocus") entry = this.LagerPlatzEntry;
                    if (s == "MengeFocus") entry = this.MengeEntry;
                }

                if (entry == null)
                {
                    // Only a position whose article has no stock management clears this flag; with
                    // no position or no article it stays true.
                    var belegankauf = true;
                    if (vm.MdeBelegPosition != null && vm.MdeBelegPosition.ArtikelItem != null && !vm.MdeBelegPosition.ArtikelItem.LagerfuehrungBool) belegankauf = false;

                    var vlp = vm.MdeBuilder?.MdeBelegart?.VorschlagLagerplatzBool;

                    // For example, with Kurzbezeichnung empty, a stock-managed article, a storage
                    // place proposal and VENummer "123", the second branch chooses the storage
                    // place field. A null proposal flag counts as no proposal.
                    if (String.IsNullOrEmpty(vm.Kurzbezeichnung) && belegankauf == true && vlp != true)
                    {
                        entry = this.LagerPlatzEntry;
                    }
                    else if (String.IsNullOrEmpty(vm.Kurzbezeichnung) && belegankauf == true && !String.IsNullOrEmpty(vm.VENummer))
                    {
                        entry = this.LagerPlatzEntry;
                    }
                    else if (String.IsNullOrEmpty(vm.VENummer))
                        entry = this.VENummerEntry;

                    // If no rule matched, for instance because VENummer is already filled, focus
                    // falls back to the quantity field.
                    if (entry == null)
                    {
                        entry = MengeEntry;
                    }


                }
                // Focus is set only when the field does not already have it.
                if (entry != null && !entry.IsFocused)
                {
                    entry.Focus();
                    // Cursor and selection are set in a later main-thread pass after Focus, so the
                    // whole text is selected and new input replaces it.
                    Device.BeginInvokeOnMainThread(() =>
                     {
                         entry.entryElement.CursorPosition = 0;
                         if (!String.IsNullOrWhiteSpace(entry.entryElement.Text)) entry.entryElement.SelectionLength = entry.entryElement.Text.Length;
                     });
                }
            });

            // Each grid doubles in size and shrinks back, 250 ms each way. When both hand modes
            // are true, the two grids animate one after the other.
            vm.PositionCreatedChanged = new Func<System.Threading.Tasks.Task>(async () =>
            {
                if (vm.MdeUserHandModeLeft)
                {
                    await this.shoppingCartLeftHandGrid.ScaleTo(2, 250);
                    await this.shoppingCartLeftHandGrid.ScaleTo(1, 250);
                }
                if (vm.MdeUserHandModeRight)
                {
                    await this.shoppingCartRightHandGrid.ScaleTo(2, 250);
                    await this.shoppingCartRightHandGrid.ScaleTo(1, 250);
                }
            });




            // When the override is enabled, the custom back action goes to the same handler as the
            // system back button.
            if (EnableBackButtonOverride)
            {
                CustomBackButtonAction = () => this.OnBackButtonPressed();
            }
        }
        IconedEntry initialIconedEntry;
        bool initialFocus;

        /// <summary>
        /// Returning true at once stops the default pop. The actual close happens later inside the
        /// asynchronous block, and only if CancelBeleg returns true.
        /// </summary>
        protected override bool OnBackButtonPressed()
        {
            var vm = (ViewModels.PositionErfassungViewModel)this.BindingContext;

            var abortPage = true;
            Device.BeginInvokeOnMainThread(async () =>
            {
                abortPage = await vm.MdeBuilder.CancelBeleg(false);

                if (abortPage)
                {
                    // The bar colour is reset only when the document is cancelled and the page closes.
                    vm.ChangeBarBackgroundColor(null);
                    await this.Navigation.PopAsync();

                    // Completes the view model's pending task with a user-cancelled info message.
                    vm._taskCompletionSource.SetResult(new BelegErfasungResultMessage(ValidationMessageType.Info, "CanceledByUser", false));


                }
            });

            return true;

        }

        protected override async void OnAppearing()
        {
            base.OnAppearing();

            AndroidActionRegisterToolbar?.Invoke();

            if (initialFocus && initialIconedEntry != null) initialIconedEntry.Focus();

            // Clearing the flag means the initial entry can receive focus only on the first
            // appearance.
            initialFocus = false;
            initialIconedEntry = null;

            if (this.BindingContext is ViewModels.PositionErfassungViewModel vm)
            {
                await System.Threading.Tasks.Task.Delay(100);

                // With no position or no target position the colour is null, the same value the
                // back handler passes.
                var color = vm.MdeBelegPosition != null && vm.MdeBelegPosition.SollBelegPosition != null ? vm.MdeBelegPosition.SollBelegPosition.FarbeIdHex : null;

                vm.ChangeBarBackgroundColor(color);

                vm.MengeBezeichnung = "";
                // Passing null makes the focus callback use its rule-based choice of field.
                vm.SetFocus(null);

            }

        }
    }
}
