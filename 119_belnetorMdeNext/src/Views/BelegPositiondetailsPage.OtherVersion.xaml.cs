using System;
using System.Threading.Tasks;
using Xamarin.CommunityToolkit.ObjectModel;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using belnetor.Mde.Next.ViewModels;

namespace belnetor.Mde.Next.Views
{
    public partial class BelegPositiondetailsPage : TabbedPage
    {
        public BelegPositiondetailsViewModel Model;
        public BelegPositiondetailsPage(BelegHeadInfo posinfo)
		{
			InitializeComponent();
            BindingContext = Model = new BelegPositiondetailsViewModel(posinfo);
		}
		protected override void OnAppearing()
		{
			base.OnAppearing();
			Model.PropertyChanged += ModelOnPropertyChanged;
            Attach(Content);
            UpdateControls();
        }
		protected override void OnDisappearing()
		{
            Model.PropertyChanged -= ModelOnPropertyChanged;
            Detach();
            base.OnDisappearing();
        }

        void Attach(View view)
        {
            if (view is IEntry entry)
            {
#if ANDROID
                entry.Completed += Entry_Completed;
#else
                entry.Completed += OnCompleted;
#endif
                return;
            }
            if (view is Grid grid)
            {
                foreach (View child in grid.Children) Attach(child);
                return;
            }
        }
        void Detach()
        {
            foreach (View view in Grid_AllChildren)
            {
                if (view is IEntry entry)
                {
#if ANDROID
                    entry.Completed -= Entry_Completed;
#else
                    entry.Completed -= OnCompleted;
#endif
                }
            }
        }

        private void ModelOnPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (e.PropertyName == nameof(BelegPositiondetailsViewModel.TotalQuantity)) { UpdateTableQuantity(); return; }
            if (e.PropertyName == nameof(BelegPositiondetailsViewModel.TableQuantity)) { UpdateTotalQuantity(); return; }
        }
#if ANDROID
        private void Entry_Completed(object sender, EventArgs e)
        {
            UpdateControls();

            if (sender is View view && view is IEntry entry)
            {
                if (Grid_AllChildren.AtIndex(view, out View next)
                    && next is IEntry nextEntry
                    && nextEntry.IsFocusable)
                {
                    nextEntry.Focus();
                }
                else
                {
                    entry.HideKeyboard();
                }
                return;
            }
        }
#else
        void OnCompleted(object sender, EventArgs e)
        {
            Task.Factory.StartNew(async () =>
            {
                await Task.Delay(TimeSpan.FromMilliseconds(200));
                Device.BeginInvokeOnMainThread(() =>
                {
                    if (CurrentPage is BelegPositiondetailsInfoPage infospage
                        && Grid_AllChildren.AtIndex(sender as View, out View next)
                        && next is IEntry nextEntry
                        && nextEntry.IsFocusable)
                    {
                        nextEntry.Focus();
                    }
                    else
                    {
                        Task.Factory.StartNew(async () =>
                        {
                            await Task.Delay(TimeSpan.FromMilliseconds(50));
                            Device.BeginInvokeOnMainThread(() =>
                            {
                                if (CurrentPage is BelegPositiondetailsInfoPage
                                    && Grid_AllChildren.AtIndex(sender as View, out View retryNext)
                                    && retryNext is IEntry retryEntry
                                    && retryEntry.IsFocusable)
                                {
                                    retryEntry.Focus();
                                }
                            });
                        });
                    }
                });
            });
        }
#endif

        void UpdateControls()
        {
            UpdateTotalQuantity();
            UpdateTableQuantity();
        }

    }

}
