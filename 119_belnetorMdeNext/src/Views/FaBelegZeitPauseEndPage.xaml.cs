/*
 * Moves keyboard focus on a time-entry page bound to a PpsZeiterfassungViewModel. The constructor
 * binds the view model and hands it a SetFocus callback, so the view model and OnAppearing share
 * one focus rule. That rule picks the first empty, editable field in a fixed order and otherwise
 * falls back to a button chosen by mode. When the quantity entry ends up focused and holds a
 * value, its whole text is selected.
 */
using System;
using System.Threading.Tasks;
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.ViewModels;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class FaBelegZeitPauseEndPage : ContentPage
    {
        public FaBelegZeitPauseEndPage(PpsZeiterfassungViewModel vm)
        {
            InitializeComponent();
            this.BindingContext = vm;

            // The view model calls this to ask for focus again, and it re-runs the same field
            // order.
            vm.SetFocus = s =>
            {
                this.SetFocus(vm);
            };
        }

        protected override async void OnAppearing()
        {
            base.OnAppearing();

            // If the binding context is not the expected view model type, no focus handling
            // happens.
            if (!(this.BindingContext is PpsZeiterfassungViewModel vm)) return;
            this.SetFocus(vm);

            if (!string.IsNullOrWhiteSpace(vm.MengeShown) && this.txtMenge.IsFocused)
            {
                // Waits 100 ms, then applies the selection on the main thread.
                await Task.Delay(100);
                this.Dispatcher.BeginInvokeOnMainThread(() =>
                {
                    this.txtMenge.entryElement.CursorPosition = 0;

                    // The cursor at 0 plus a selection of the full length marks the whole value,
                    // so text "12" gets a selection length of 2 and typing replaces it.
                    if (!string.IsNullOrWhiteSpace(this.txtMenge.entryElement.Text))
                        this.txtMenge.entryElement.SelectionLength = this.txtMenge.entryElement.Text.Length;
                });
            }
        }

        private void SetFocus(PpsZeiterfassungViewModel vm)
        {
            // The order is position, quantity, good quantity, start, end, duration, and a field is
            // skipped if it is filled or read-only.
            if (string.IsNullOrWhiteSpace(this.BelPos.Text) && !vm.BelegPositionReadonly)
            {
                this.BelPos.Focus();
            }
            else if (string.IsNullOrWhiteSpace(this.txtMenge.Text) && !vm.MengeReadonly)
            {
                this.txtMenge.Focus();
            }
            else if (string.IsNullOrWhiteSpace(this.txtMengeGut.Text) && !vm.MengeGutReadonly)
            {
                this.txtMengeGut.Focus();
            }
            else if (string.IsNullOrWhiteSpace(this.StartPicker.Text) && !vm.StartReadonly)
            {
                this.StartPicker.Focus();
            }
            else if (string.IsNullOrWhiteSpace(this.EndPicker.Text) && !vm.EndReadonly)
            {
                this.EndPicker.Focus();
            }
            else if (string.IsNullOrWhiteSpace(this.DurationPicker.Text) && !vm.DurationReadonly)
            {
                this.DurationPicker.Focus();
            }
            else
            {
                // If both modes are set, SaveButton is focused last.
                if (vm.IsStandardMode) this.StopButton.Focus();
                if (vm.IsAdminMode) this.SaveButton.Focus();
            }
        }
    }
}
