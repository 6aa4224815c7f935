/*
 * Collects a handwritten signature and a typed plain-text name, and returns them to the caller
 * through a task. Callers await ClosedTask. It completes with an image item when the submit
 * command runs, or with null when the back button is pressed. Both paths share the _submitted
 * flag, so only the first one pops the page and sets the result. A TaskCompletionSource throws if
 * its result is set twice. When the page appears, focus moves to the text entry.
 */
using System.Runtime.CompilerServices;
using System.Windows.Input;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Data.Services;
using belnetor.Mde.Next.Resources;
using MvvmHelpers.Commands;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using TaskCompletionSource = System.Threading.Tasks.TaskCompletionSource<belnetor.Mde.Next.Data.MdeBelegeBilderItem>;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class SignaturePadPage : AndroidBackButtonContentPage
    {
        private readonly ISettingsService _settingsService;
        /// <summary>
        /// Completes exactly once: with the captured item after submit, or with null after back.
        /// </summary>
        public System.Threading.Tasks.Task<MdeBelegeBilderItem> ClosedTask => _taskCompletionSource?.Task;
        private ICommand _submitCommand;
        /// <summary>
        /// Set by whichever of back or submit runs first; the later one then returns without
        /// touching navigation or the task.
        /// </summary>
        private bool _submitted;
        public ICommand SubmitCommand { get => _submitCommand; set { _submitCommand = value; OnPropertyChanged(nameof(SubmitCommand)); } }
        private readonly TaskCompletionSource _taskCompletionSource = new TaskCompletionSource();

        public SignaturePadPage(ISettingsService settingsService)
        {
            _settingsService = settingsService;
            InitializeComponent();
            SubmitCommand = new AsyncCommand(Submit);
            signatureView.ClearLabel.Text = AppResources.CaptionUnterschriftZuruecksetzen;
            signatureView.CaptionText = AppResources.CaptionUnterschriftLabel;
        }

        private string _title1;

        public string Title1
        {
            get => _title1;
            set
            {
                _title1 = value;
                OnPropertyChanged(nameof(Title1));
            }
        }

        private string _title2;

        public string Title2
        {
            get => _title2;
            set
            {
                _title2 = value;
                OnPropertyChanged(nameof(Title2));
            }
        }

        private string _unterschriftKlartext;

        public string UnterschriftKlartext
        {
            get => _unterschriftKlartext;
            set
            {
                _unterschriftKlartext = value;
                OnPropertyChanged(nameof(UnterschriftKlartext));
            }
        }



        /// <summary>
        /// A Handmodus of 0 gives EndAndExpand. Any other value, or no MdeUser at all (null == 0 is
        /// false), gives StartAndExpand.
        /// </summary>
        public LayoutOptions MdeUserHandMode =>
            (_settingsService.MdeUser?.Handmodus == 0
                ? LayoutOptions.EndAndExpand
                : LayoutOptions.StartAndExpand);

        /// <summary>
        /// Always returns true so the platform does not navigate again, because the pop is done
        /// explicitly here.
        /// </summary>
        protected override bool OnBackButtonPressed()
        {
            if (_submitted)
                return true;
            _submitted = true;
            base.OnBackButtonPressed();
            Navigation.PopAsync();
            _taskCompletionSource.SetResult(null);
            return true;
        }

        private async System.Threading.Tasks.Task SetFocus()
        {
            var entry2Focus = UnterschriftEntry;
            entry2Focus.Focus();
            // Waits 100 ms after focusing, then on the main thread sets the cursor to 0 and
            // selects all existing text, so typing replaces it.
            await System.Threading.Tasks.Task.Delay(100);
            Dispatcher.BeginInvokeOnMainThread(() =>
            {
                entry2Focus.entryElement.CursorPosition = 0;
                if (!string.IsNullOrWhiteSpace(entry2Focus.entryElement.Text))
                    entry2Focus.entryElement.SelectionLength = entry2Focus.entryElement.Text.Length;
            });
        }

        protected override async void OnAppearing()
        {
            base.OnAppearing();

            await SetFocus();
        }

        private void Clear_Clicked(object sender, System.EventArgs e)
        {
            signatureView.Clear();
        }

        private async System.Threading.Tasks.Task Submit()
        {
            // Renders black strokes on a white background as PNG.
            var image = await signatureView.GetImageStreamAsync(SignaturePad.Forms.SignatureImageFormat.Png, Color.Black, Color.White, true, true);
            System.IO.MemoryStream ms = new System.IO.MemoryStream();
            // If no stream comes back, ms stays empty and Bild becomes a zero-length array.
            if (image != null)
            {
                image.Position = 0;
                image.CopyTo(ms);
            }

            // The item is built before the _submitted check, so a repeated submit still renders an
            // image but then discards it.
            var bildItem = new MdeBelegeBilderItem() { Bild = ms.ToArray(), BildTyp = 1, BildText = UnterschriftKlartext };

            // The page is popped before the result is set, so the caller continues with the page
            // already off the stack. A second submit is ignored.
            if (_submitted) return;
            _submitted = true;
            await Navigation.PopAsync();
            _taskCompletionSource.SetResult(bildItem);
        }
    }
}
