/*
 * Shows the pictures attached to a document or to one of its positions in a three-column grid, and
 * lets the user add camera photos or open a picture to remove it. The mode command picks which
 * list is shown. SetBilder then rebuilds the grid from that list behind a busy popup, and AddBild
 * places each picture in the next free cell. Visibility and tab captions are computed from
 * BildMode and the two Bilder collections, so every change is followed by change notifications.
 * Callers await ClosedTask, which is completed on submit or on the back button.
 */
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Data.Services;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.ViewModels;
using MvvmHelpers.Commands;
using Rg.Plugins.Popup.Services;
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using System.Windows.Input;
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class MdeBelegeBilderPage : AndroidBackButtonContentPage
    {
        readonly ISettingsService _settingsService;
        ICommand _setModeCommand;
        ICommand _submitCommand;

        public MdeBeleg MdeBeleg { get; set; }
        public MdeBelegPosition MdeBelegPosition { get; set; }

        public BildMode BildMode { get; set; }

        public ICommand SetModeCommand
        {
            get => _setModeCommand;
            set
            {
                _setModeCommand = value;
                OnPropertyChanged();
            }
        }

        public ICommand SubmitCommand {
            get => _submitCommand;
            set
            {
                _submitCommand = value;
                OnPropertyChanged();
            }
        }

        public bool ShowPosition
        {
            // The setter ignores the assigned value and only raises a change notification. The
            // visible value always comes from BildMode, and ShowBeleg below works the same way.
            get => BildMode == BildMode.Position;
#pragma warning disable 067
            set => OnPropertyChanged();
#pragma warning restore 067
        }

        public bool ShowBeleg
        {
            get => BildMode == BildMode.Beleg;
#pragma warning disable 067
            set => OnPropertyChanged();
#pragma warning restore 067
        }

        /// <summary>
        /// Handmodus 0 gives EndAndExpand. Any other value, and a null MdeUser (null compared with
        /// 0 is false), gives StartAndExpand.
        /// </summary>
        public LayoutOptions MdeUserHandMode => _settingsService.MdeUser?.Handmodus == 0 ? LayoutOptions.EndAndExpand : LayoutOptions.StartAndExpand;

        public String PositionTabCaption
        {
            get
            {
                // Reads MdeBelegPosition without a null check, so a caption needs a non-null
                // position, as BelegTabCaption needs a non-null MdeBeleg.
                var count = MdeBelegPosition.Bilder.Count;
                return $"{AppResources.CaptionBelegPosition} ({count})";
            }
#pragma warning disable 067
            set => OnPropertyChanged();
#pragma warning restore 067
        }

        public String BelegTabCaption
        {
            get
            {
                var count = MdeBeleg.Bilder.Count;
                return $"{AppResources.CaptionBeleg} ({count})";
            }
#pragma warning disable 067
            set => OnPropertyChanged();
#pragma warning restore 067
        }

        /// <summary>
        /// Created once per page, so ClosedTask completes at most once and keeps the first result.
        /// </summary>
        TaskCompletionSource<object> _taskCompletionSource = new TaskCompletionSource<object>();
        bool _submitted;

        public Task<object> ClosedTask => _taskCompletionSource?.Task;

        protected override bool OnBackButtonPressed()
        {
            // This path and Submit may both run; only the first call completes the source.
            _taskCompletionSource.TrySetResult(true);
            return base.OnBackButtonPressed();
        }

        public MdeBelegeBilderPage(MdeBeleg beleg, MdeBelegPosition belPos, ISettingsService settingsService)
        {
            MdeBeleg = beleg;
            MdeBelegPosition = belPos;

            _settingsService = settingsService;
            InitializeComponent();
            SetModeCommand = new AsyncCommand<BildMode>(async (BildMode mode) =>
            {

                // Asking for Position without an article number only shows an info message; the
                // next step then falls back to Beleg mode.
                if (mode == BildMode.Position && String.IsNullOrWhiteSpace(MdeBelegPosition?.Artikelnummer))
                {
                    var r = new MdeBaseViewModel(Navigation);
                    r.ShowInfo(AppResources.ErrPicturePosNoArtikelPosInit);
                }
                // Example: a blank Artikelnummer with mode Position gives BildMode.Beleg. When an
                // article number is present, the requested mode is kept.
                BildMode = String.IsNullOrWhiteSpace(MdeBelegPosition?.Artikelnummer) ? BildMode.Beleg : mode;
                await SetBilder();

                // Visibility and both captions depend on BildMode and the rebuilt list, so they
                // are raised after SetBilder has finished.
                this.OnPropertyChanged("ShowBeleg");
                this.OnPropertyChanged("ShowPosition");
                this.OnPropertyChanged("BelegTabCaption");
                this.OnPropertyChanged("PositionTabCaption");

            });

            SubmitCommand = new AsyncCommand(Submit);

            // Routes the custom back action through OnBackButtonPressed, so ClosedTask also
            // completes on that path.
            if (EnableBackButtonOverride)
            {
                CustomBackButtonAction = new Action(() => OnBackButtonPressed());
            }
        }

        async Task Submit()
        {
            // The page is popped first, so whoever awaits ClosedTask resumes after navigation has
            // returned. A second submit is ignored.
            if (_submitted) return;
            _submitted = true;
            await this.Navigation.PopAsync();
            _taskCompletionSource.TrySetResult(true);
        }

        public async Task SetBilder()
        {
            // The busy popup is popped in finally, so it is removed even if rebuilding throws.
            await PopupNavigation.Instance.PushAsync(new BusyPopupPage(), true);

            try
            {
                // Rebuilding runs on the main thread because it changes picGrid's children. The
                // loop keeps the first child and removes every later one.
                await Device.InvokeOnMainThreadAsync(() =>
                {
                    while (picGrid.Children.Count > 1) picGrid.Children.RemoveAt(picGrid.Children.Count - 1);

                    var list = (BildMode == BildMode.Position) ? MdeBelegPosition.Bilder : MdeBeleg.Bilder;
                    foreach (var bild in list)
                    {
                        AddBild(bild);
                    }

                }).ConfigureAwait(true);
            }
            finally
            {
                await PopupNavigation.Instance.PopAsync(true);
            }
        }

        private void AddBild(MdeBelegeBilderItem bild)
        {
            // The count includes the kept first child, so the first picture gets index 1, which is
            // column 1 of row 0. With four children present, the next picture goes to column 1,
            // row 1.
            var indexes = GetIndexes(picGrid.Children.Count);
            Grid g = new Grid();

            // The activity indicator and the image are stacked in one inner grid, so both occupy
            // the same cell.
            g.Children.Add(new ActivityIndicator { IsRunning = true, MinimumHeightRequest = 50, WidthRequest = 50 });

            // The stream factory creates a new MemoryStream over the stored bytes each time the
            // source is read.
            var imager = new MdeImage() { BildItem = bild, Source = ImageSource.FromStream(() => new MemoryStream(bild.Bild)) };
            var tapGestureRecognizer2 = new TapGestureRecognizer();
            tapGestureRecognizer2.Tapped += Imager_Tapped;
            imager.GestureRecognizers.Add(tapGestureRecognizer2);
            // Adds a 106-unit row only when the target row does not exist yet. Rows are never
            // removed in this page.
            if (picGrid.RowDefinitions.Count - 1 < indexes.Item2) picGrid.RowDefinitions.Add(new RowDefinition { Height = 106 });

            g.Children.Add(imager);
            picGrid.Children.Add(g, indexes.Item1, indexes.Item2);
        }

        private async void TapGestureRecognizer_Tapped(object sender, EventArgs e)
        {
            Stream stream = null;
            try
            {
                // A null photo, as when capture is cancelled, leaves lists and grid unchanged.
                var photo = await MediaPicker.CapturePhotoAsync(new MediaPickerOptions() { Title = "Make a picture" });
                if (photo != null)
                {
                    stream = await photo.OpenReadAsync();
                    stream.Position = 0;

                    var mdeBild = new MdeBelegeBilderItem();
                    var mediaHelper = DependencyService.Get<IMediaHelper>();

                    var dimensions = await mediaHelper.GetOriginalDimensionsAsync(photo.FullPath);

                    byte[] bytes = mediaHelper.ReadFully(stream);

                    // Integer division gives the shrink factor. A longest side of 3000 gives
                    // divisor 1 and keeps the original bytes. A longest side of 4000 gives 2, so a
                    // 4000x3000 photo is resized to 2000x1500.
                    int maxDsmension = Math.Max(dimensions.Item1, dimensions.Item2);
                    int divisor = maxDsmension / 1920;

                    if (divisor <= 1)
                    {
                        mdeBild.Bild = bytes;
                    }
                    else
                    {
                        mdeBild.Bild = await mediaHelper.ResizeImage(bytes, dimensions.Item1 / divisor, dimensions.Item2 / divisor);
                    }

                    // The new item goes into the list for the current mode and is appended to the
                    // grid directly, without a full rebuild.
                    if (BildMode == BildMode.Position) MdeBelegPosition.Bilder.Add(mdeBild);
                    else MdeBeleg.Bilder.Add(mdeBild);

                    AddBild(mdeBild);

                    this.OnPropertyChanged("BelegTabCaption");
                    this.OnPropertyChanged("PositionTabCaption");
                }
            }
            catch (Exception ex)
            {
                // Any failure in capture, reading or resizing is shown as an alert, and the
                // finally still disposes the stream.
                await DisplayAlert("Fehler", ex.Message, "OK");
            }
            finally
            {
                stream?.Dispose();
            }
        }

        private Tuple<int, int> GetIndexes(int count)
        {
            // Example: count 7 gives column 1, row 2.
            var x = count % 3;
            var y = count / 3;

            return new Tuple<int, int>(x, y);
        }

        private async void Imager_Tapped(object sender, EventArgs e)
        {
            var bild = sender as MdeImage;
            var page = new MdeBelegBildPage();
            page.SetBild(bild.BildItem);
            await Navigation.PushAsync(page);
            // Waits until the detail page closes. A null result leaves the picture in place; any
            // other result removes it from the list for the current mode.
            var res = await page.ClosedTask;
            if (res == null)
                return;

            if (BildMode == BildMode.Position) MdeBelegPosition.Bilder.Remove(bild.BildItem);
            else MdeBeleg.Bilder.Remove(bild.BildItem);
            this.OnPropertyChanged("BelegTabCaption");
            this.OnPropertyChanged("PositionTabCaption");

            // The grid is rebuilt because cell positions come from child indexes, and dropping one
            // cell alone would leave later pictures in their old places.
            await SetBilder();

            var options = new Xamarin.CommunityToolkit.UI.Views.Options.ToastOptions
            {
                BackgroundColor = (Color)Application.Current.Resources["Success"],
                Duration = TimeSpan.FromMilliseconds(3000),
                MessageOptions = new Xamarin.CommunityToolkit.UI.Views.Options.MessageOptions
                {
                    Foreground = Color.White,
                    Font = Font.SystemFontOfSize(16),
                    Message = $"Foto gelöscht",
                    Padding = new Thickness(16)
                }
            };

            // The toast is the method's last step, so continuing off the UI thread after
            // ConfigureAwait(false) affects nothing here.
            await Application.Current.MainPage.DisplayToastAsync(options).ConfigureAwait(false);
        }
    }
}
