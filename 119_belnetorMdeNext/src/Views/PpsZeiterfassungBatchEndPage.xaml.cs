/*
 * Shows a batch time-entry end form bound to the given view model and moves keyboard focus to the
 * next field that still needs input. The view model can trigger that focus logic through its
 * delegate, and the page also runs it each time it appears.
 */
using System;
using belnetor.Mde.Next.ViewModels;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class PpsZeiterfassungBatchEndPage : ContentPage
    {
        public PpsZeiterfassungBatchEndPage(PpsZeitErfassungBatchViewModel vm)
        {
            InitializeComponent();

            BindingContext = vm;
            // The delegate's argument is ignored; every request from the view model runs the same
            // field order as on appearing.
            vm.SetFocus = (s) =>
            {
                this.SetFocus(vm);
            };
        }
        protected override void OnAppearing()
        {
            base.OnAppearing();
            if (this.BindingContext is PpsZeitErfassungBatchViewModel vm)
            {
                this.SetFocus(vm);

                // The selection length is set to the full text length only when the quantity field
                // actually received focus and a quantity is shown.
                if (!String.IsNullOrWhiteSpace(vm.MengeShown) && txtMenge.IsFocused)
                {
                    txtMenge.entryElement.SelectionLength = txtMenge.entryElement.Text.Length;

                } 
            }
        }
        /// <summary>
        /// Focus goes to the first field that is empty or whitespace and not read-only, in the
        /// order quantity, good quantity, start, end, duration. For example, a filled quantity and
        /// an empty, editable good quantity focuses good quantity. When every field is filled or
        /// read-only, the stop button gets focus.
        /// </summary>
        private void SetFocus(PpsZeitErfassungBatchViewModel vm)
        {
            if (String.IsNullOrWhiteSpace(txtMenge.Text)
                && !vm.MengeReadonly)
            {
                txtMenge.Focus();
            }
            else if (String.IsNullOrWhiteSpace(txtMengeGut.Text)
                     && !vm.MengeGutReadonly)
            {
                txtMengeGut.Focus();
            }
            else if (String.IsNullOrWhiteSpace(StartPicker.Text)
                     && !vm.StartReadonly)
            {
                StartPicker.Focus();
            }
            else if (String.IsNullOrWhiteSpace(EndPicker.Text)
                     && !vm.EndReadonly)
            {
                EndPicker.Focus();
            }
            else if (String.IsNullOrWhiteSpace(DurationPicker.Text)
                     && !vm.DurationReadonly)
            {
                DurationPicker.Focus();
            }
            else
            {
                StopButton.Focus();
            }
        }
    }
}
