/*
 * A test page for trying out number formatting, barcode input and a navigation flow. Its string
 * and command properties raise a change notification on every set, even when the value is
 * unchanged. The constructor adds a toolbar item and creates two commands, then fills the
 * separator entry with the current decimal separator. One command replaces the current culture
 * with a copy whose decimal separator is the entered text. The other parses the barcode text and
 * reports whether the group separator character (U+001D) appears, and a button handler searches
 * one article and opens the collie capture page, waiting until it closes.
 */
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.ViewModels;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Windows.Input;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class SandBoxPage : ContentPage
    {
        private string _timeText;
        public string TimeText
        {
            get => _timeText;
            set
            {
                _timeText = value;
                OnPropertyChanged(nameof(TimeText));
            }
        }

        private string _dateText;
        public string DateText
        {
            get => _dateText;
            set
            {
                _dateText = value;
                OnPropertyChanged(nameof(DateText));
            }
        }

        private string _mengeShown;
        public string MengeShown
        {
            get => _mengeShown;
            set
            {
                _mengeShown = value;
                OnPropertyChanged(nameof(MengeShown));
            }
        }
        private decimal? _mengeDec;
        public decimal? MengeDec
        {
            get => _mengeDec;
            set
            {
                _mengeDec = value;
                OnPropertyChanged(nameof(MengeDec));
            }
        }
        private string _menge;

        public string Menge
        {
            get => _menge;
            set { _menge = value; OnPropertyChanged(nameof(Menge)); }
        }

        private string _textBarcode;
        public string TextBarcode
        {
            get => _textBarcode;
            set
            {
                _textBarcode = value;
                OnPropertyChanged(nameof(TextBarcode));
            }
        }


        private string _textBarcodeNewValue;
        public string TextBarcodeNewValue
        {
            get => _textBarcodeNewValue;
            set
            {
                _textBarcodeNewValue = value;
                OnPropertyChanged(nameof(TextBarcodeNewValue));
            }
        }
        /// <summary>
        /// This field backs SubmitMengeShownCommand, while _mengeCommand backs SubmitMengeCommand,
        /// so the field names and property names do not pair up one to one.
        /// </summary>
        private ICommand _mengeShownCommand;
        public ICommand SubmitMengeShownCommand
        {
            get => _mengeShownCommand;
            set
            {
                _mengeShownCommand = value;
                OnPropertyChanged(nameof(SubmitMengeShownCommand));
            }
        }


        private ICommand _mengeSetCommand;
        public ICommand MengeSetCommand
        {
            get => _mengeSetCommand;
            set
            {
                _mengeSetCommand = value;
                OnPropertyChanged(nameof(MengeSetCommand));
            }
        }

        private ICommand _barcodeSetCommand;
        public ICommand BarcodeSetCommand
        {
            get => _barcodeSetCommand;
            set
            {
                _barcodeSetCommand = value;
                OnPropertyChanged(nameof(BarcodeSetCommand));
            }
        }


        private ICommand _barcodeTextChangedCommand;
        public ICommand BarcodeTextChangedCommand
        {
            get => _barcodeTextChangedCommand;
            set
            {
                _barcodeTextChangedCommand = value;
                OnPropertyChanged(nameof(BarcodeTextChangedCommand));
            }
        }


        private ICommand _mengeCommand;
        public ICommand SubmitMengeCommand
        {
            get => _mengeCommand;
            set
            {
                _mengeCommand = value;
                OnPropertyChanged(nameof(SubmitMengeCommand));
            }
        }


        public SandBoxPage()
        {
            InitializeComponent();
            // The item goes into the secondary toolbar order, and its command only writes a line
            // to the console.
            ToolbarItems.Add(new ToolbarItem {
                Text = "Click",
                Priority = 0,
                IconImageSource = null,
                Order = ToolbarItemOrder.Secondary,
                Command = new Command(() => System.Console.WriteLine("Clicked"))
            });

            // Empty or null input leaves the culture untouched. The culture is rebuilt from the
            // current thread culture's name, so a separator set by an earlier submission is
            // discarded before the new one is applied. For example, on de-DE, entering "." makes
            // "." the decimal separator for both numbers and currency.
            SubmitMengeShownCommand = new Command(() => {
                if (string.IsNullOrEmpty(MengeShown))
                    return;
                var culture = System.Threading.Thread.CurrentThread.CurrentCulture.Name;
                var cul = new CultureInfo(culture);
                cul.NumberFormat.NumberDecimalSeparator = MengeShown;
                cul.NumberFormat.CurrencyDecimalSeparator = MengeShown;
                // Assigning CultureInfo.CurrentCulture changes the culture of the calling thread,
                // so later culture-sensitive parsing on that thread sees the new separator.
                CultureInfo.CurrentCulture = cul;
            });

            MengeSetCommand = new Command(() =>
            {
                try
                {
                    // The result is nullable, and GetValueOrDefault shows a null result as 0 in
                    // the success message.
                    var menge = TextBarcode.FormatMengeCurrentCulture();
                    new MdeBaseViewModel().ShowSuccess(menge.GetValueOrDefault().ToString());

                    // The parse result is not used. Any exception it throws ends the block, and
                    // the catch shows its message as an error.
                    BarCodeParser.Parse(TextBarcode, null);
                    // The two checks are independent. A group separator in the value shows an
                    // error, and then either the new-value success or "nothing" is shown as well,
                    // so one run without an exception shows two or three messages.
                    if (TextBarcode.Contains('\u001d'))
                        new MdeBaseViewModel().ShowError(
                            "Got it in Value");
                    if (TextBarcodeNewValue?.Contains('\u001d') == true)
                        new MdeBaseViewModel().ShowSuccess(
                            "Got it in New Value");
                    else
                        new MdeBaseViewModel().ShowInfo("nothing");
                }
                catch (Exception ex)
                {
                    new MdeBaseViewModel().ShowError(ex.Message);
                }

            });
            // This runs after the commands are created and shows the thread's current decimal
            // separator as the entry's starting text.
            MengeShownEntry.Text = Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator;
        }

        private async void Button_Clicked(object sender, EventArgs e)
        {
            // The search uses 0, 0 and a fixed article number. A null result or an empty item list
            // ends the handler without any navigation.
            var sr =
                await new ArtikelDataProvider(this.Navigation).SearchAsync(0,  0, "10000004");
            if (sr == null)
                return;

            if (sr.Items.Any() == false)
                return;

            // The model is created in UnlimitedSelf mode, with null for every other optional
            // argument.
            var model = new ErfassungColliListViewModel(this.Navigation, null, null,
                CollieErfassungMode.UnlimitedSelf,
                null, null, null) { Title = AppResources.CaptionCollies };
            await this.Navigation.PushAsync(new ErfassungColliPage(model));
            // Awaiting ClosedTask keeps the handler suspended until the model signals that the
            // pushed page has closed.
            await model.ClosedTask;
        }

        private void Button_Clicked_1(object sender, EventArgs e)
        {

        }

        private void Barcode_TextChanged(object sender, TextChangedEventArgs e)
        {
            var test = e.NewTextValue;
            // Only the new text value is checked, and each match creates a fresh view model to
            // show the message.
            if (test.Contains('\u001d'))
                new MdeBaseViewModel().ShowError("Yes got it");
        }
    }
}
