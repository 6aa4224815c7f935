/*
 * Shows one photo item and lets the user delete it. SetBild stores the item and displays its bytes
 * as the image. DeleteCommand asks for confirmation, leaves the page and completes ClosedTask with
 * the item. A caller can await ClosedTask to learn which photo was deleted; nothing in this page
 * completes the task if the page is left another way.
 */
using belnetor.Mde.Next.Resources;
using MvvmHelpers.Commands;
using System;
using System.Threading.Tasks;
using System.Windows.Input;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class MdeBelegBildPage : ContentPage
    {
        private ICommand _deleteCommand;

        public Task<object> ClosedTask => _taskCompletionSource?.Task;

        public ICommand DeleteCommand
        {
            get => _deleteCommand;
            set
            {
                _deleteCommand = value;
                // Raised so that bindings to DeleteCommand pick up the command assigned in the
                // constructor.
                OnPropertyChanged(nameof(DeleteCommand));
            }
        }

        public Data.MdeBelegeBilderItem Bild { get; set; }

        public Data.MdeBeleg MdeBeleg { get; set; }

        public Data.MdeBelegPosition MdeBelegPosition { get; set; }

        internal TaskCompletionSource<object> _taskCompletionSource = new TaskCompletionSource<object>();
        private bool _deleted;

        public MdeBelegBildPage()
        {
            InitializeComponent();

            DeleteCommand = new AsyncCommand(async () =>
            {
                ConfirmationPopUpPage popUp = new ConfirmationPopUpPage(AppResources.ConfirmDeletePhoto)
                {
                    YesColor = (Color)Application.Current.Resources["Error"],
                    YesTextColor = Color.White,
                    YesBorderColor = (Color)Application.Current.Resources["Error"],
                    YesCaption = AppResources.Delete,
                    YesIcon = "\uE872",

                    NoColor = Color.White,
                    NoTextColor = (Color)Application.Current.Resources["BlueDarkest"],
                    NoBorderColor = (Color)Application.Current.Resources["BlueDarkest"],
                    NoIcon = "\uE5C9",
                    NoCaption = AppResources.Cancel
                };

                Services.DialogService dialogService = new Services.DialogService();

                if (!await dialogService.ShowConfirmationDialogAsync(popUp))
                    return;

                // Guards against a second confirmed delete, because SetResult throws if the task
                // has already been completed.
                if (_deleted) return;
                _deleted = true;
                await Navigation.PopAsync();

                // Completed after PopAsync, so awaiting callers resume only once the page is off
                // the navigation stack.
                _taskCompletionSource.SetResult(Bild);
            });
        }

        public void SetBild(Data.MdeBelegeBilderItem bild)
        {
            Bild = bild;
            // The factory creates a new MemoryStream over the stored byte array each time the
            // image source is read.
            imagePhoto.Source = ImageSource.FromStream(() => new System.IO.MemoryStream(bild.Bild));
        }
    }

    /// <summary>
    /// Image that also carries the photo item it displays.
    /// </summary>
    class MdeImage : Image
    {
        public Data.MdeBelegeBilderItem BildItem { get; set; }
    }
}
