using belnetor.Mde.Next.ViewModels;
using System;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class NewChargePage : ContentPage
    {	
		/// <summary>
		/// Takes the view model from the caller; its SetFocus hook is assigned here, so the
		/// XAML-declared BindingContext is replaced later by this instance.
		/// </summary>
		public NewChargePage(ChargeNewViewModel chargeVm)
		{
			InitializeComponent();

            // attach an action method to focus on the first entry field
            chargeVm.SetFocus = async (ChargenConfig c) =>
            {
                Controls.IconedEntry entry;

                // The short delay lets the page finish appearing before Focus is requested, since
                // focusing too early may be ignored.
                await Task.Delay(100);

                // set focus depending on the requirement and emptiness of the entries
                // select the batch number if it is empty
                if (string.IsNullOrWhiteSpace(ChargeEntry.Text))
                    entry = ChargeEntry;
                // else if the external batch number is required and empty then select it
                else if (c.ChargenummerExternRequired && string.IsNullOrWhiteSpace(ChargeExternEntry.Text))
                    entry = ChargeExternEntry;
                else if (c.MhdRequired && string.IsNullOrWhiteSpace(MHDEntry.Entry.Text))
                    entry = MHDEntry.Entry;
                else
                    entry = MengeEntry;

                entry.Focus();
                // select the whole text because select and cursor position is not synced
                Device.BeginInvokeOnMainThread(() =>
                {
                    // Runs after Focus on the main thread so cursor and selection are applied once
                    // the native entry is active; an empty field gets no selection.
                    entry.entryElement.CursorPosition = 0;
                    if (!string.IsNullOrWhiteSpace(entry.entryElement.Text))
                        entry.entryElement.SelectionLength = entry.entryElement.Text.Length;
                });
            };

            // Assigned after SetFocus is set so OnAppearing finds the hook on the same instance.
            BindingContext = chargeVm;
        }
              
        /// <summary>
        /// If the back button is pressed show a yes/no message box to undo
        /// changes, return true to prevent closing directly
        /// </summary>       
        protected override bool OnBackButtonPressed()
        {            
            // if there are changes the action may be canceled
            ChargeNewViewModel vm = (ChargeNewViewModel)BindingContext;
            // The value set in the callback is never returned; the method always returns true and
            // closing happens only through PopAsync.
            bool result = true;
            // use of ui elements (message boxes) requires that the ui thread is used
            Device.BeginInvokeOnMainThread(async () =>
            {                
                // cancel and close the page if backbutton is pressed
                if ((result = await vm.Cancel()))
                    await Navigation.PopAsync();
            });

            // prevent directly closing this page
            return true;
        }

        protected override void OnAppearing()
        {
            // SetFocus may be null if the page was built without the constructor's view model,
            // hence the null-conditional call.
            base.OnAppearing();
            // set the focus on the first entry field
            (this.BindingContext as ChargeNewViewModel).SetFocus?.Invoke((this.BindingContext as ChargeNewViewModel).ChargenConfig);
        }
    }
}
