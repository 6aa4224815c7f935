/*
 * Backs a page where the user ticks any number of stock articles and hands the ticked ones back to
 * a waiting caller. SetArtikelBestand wraps each ArtikelBestandItem in an ArtikelSelectViewModel
 * and fills ArtikelnShowList, which the commands then read. Tapping a row toggles the Selected
 * flag of SelectedObject, and SubmitCommand passes the selected items through
 * _taskCompletionSource. ArtikelSelectViewModel raises change notices for its icon and colour
 * whenever Selected changes, so each row redraws on its own.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Windows.Input;
using belnetor.Mde.Next.Views;
using MvvmHelpers;
using MvvmHelpers.Commands;
using MvvmHelpers.Interfaces;
using Xamarin.CommunityToolkit.UI.Views;
using Xamarin.Forms;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Resources;
using System.Linq;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;

namespace belnetor.Mde.Next.ViewModels
{
    public class ArtikelMultiSelectViewModel : MdeBaseViewModel
    {
        private bool _submitted;

        public ArtikelMultiSelectViewModel() : base()
        {
        }

        public ArtikelMultiSelectViewModel(INavigation nav) : this()
        {
            Navigation = nav;

            // Toggles rather than sets, so tapping a row a second time unticks it; SelectedObject
            // must already be set by the list binding when the command runs.
            ItemSelectedCommand = new Command(() =>
            {
                SelectedObject.Selected = !SelectedObject.Selected;
            });

            // Clears ScannerInput after a short delay, which leaves the entry empty for the next
            // scan.
            SubmitScannerInputCommand = new AsyncCommand(async () =>
            {
                try
                {
                    await Task.Delay(1);
                    ScannerInput = null;

                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            });

            SubmitCommand = new AsyncCommand(async () =>
            {
                try
                {

                    // The page is popped before the result is set, so the awaiting caller resumes
                    // only once this page is gone; a second submit is ignored.
                    if (_submitted) return;
                    _submitted = true;
                    await Navigation.PopAsync();
                    // The result keeps the order of ArtikelnShowList, and an empty selection
                    // yields an empty list rather than null.
                    _taskCompletionSource.SetResult(ArtikelnShowList.Where(a => a.Selected).Select(a => a.Item).ToList());
                }
                catch (Exception ex)
                {

                    ShowError(ex.Message);
                }
            });

            // Inverts each row's flag on its own, so with three rows of which one is ticked, the
            // result is two ticked rows and one unticked row.
            SelectAllCommand = new AsyncCommand(async () =>
            {
                try
                {
                    foreach (var artBbst in ArtikelnShowList)
                    {
                        artBbst.Selected = !artBbst.Selected;
                    }
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            });
        }

        private string _scannerInput;
        public string ScannerInput
        {
            get => _scannerInput;
            set
            {
                _scannerInput = value;
                OnPropertyChanged("ScannerInput");
            }
        }

        public ICommand SubmitScannerInputCommand { get; set; }

        public ICommand ItemSelectedCommand
        {
            get => _itemSelectedCommand;
            set
            {
                _itemSelectedCommand = value;
                OnPropertyChanged("ItemSelectedCommand");
            }
        }

        public IAsyncCommand SubmitCommand { get; set; }
        public IAsyncCommand SelectAllCommand { get; set; }

        public Dictionary<string, ArtikelBestandItem> Artikeln { get; set; }
      
        public ObservableRangeCollection<ArtikelSelectViewModel> ArtikelnShowList { get; set; }
        /// <summary>
        /// ArtikelnShowList raises no change notice when it is replaced, so a binding made before
        /// this call keeps showing the old collection.
        /// </summary>
        public void SetArtikelBestand(IEnumerable<ArtikelBestandItem> artikeln)
        {
            ArtikelnShowList = new ObservableRangeCollection<ArtikelSelectViewModel>();
            ArtikelnShowList.AddRange(artikeln.Select(a => new ArtikelSelectViewModel { Item = a}));

          
        }

        ArtikelSelectViewModel _selectedObject;

        private ICommand _itemSelectedCommand;

        public ArtikelSelectViewModel SelectedObject
        {
            get=> _selectedObject;
            set
            {
                _selectedObject = value;
                OnPropertyChanged("SelectedObject");
            }
        }

        /// <summary>
        /// Convert.ToInt32 turns a null Handmodus, as when there is no user, into 0, so without a
        /// user the right-hand layout is chosen.
        /// </summary>
        public bool MdeUserHandModeRight => Convert.ToInt32(SettingsService.MdeUser?.Handmodus) == 0;
        public bool MdeUserHandModeLeft => Convert.ToInt32(SettingsService.MdeUser?.Handmodus) == 1;
    }


    public class ArtikelSelectViewModel : MdeBaseViewModel
    {
        bool _selected;
        public ArtikelSelectViewModel() : base()
        {

        }
        public ArtikelBestandItem Item { get; set; }

        /// <summary>
        /// Also notifies SelectionIconCode and SelectionColor, because both getters are computed
        /// from Selected.
        /// </summary>
        public bool Selected
        {
            get => _selected;
            set
            {
                _selected = value;
                OnPropertyChanged("Selected");
                OnPropertyChanged("SelectionIconCode");
                OnPropertyChanged("SelectionColor");
            }
        }
        public Color SelectionColor
        {
            // Both colours are read from the application resources on every get, so the
            // Interactive and GrayDarker keys must exist there.
            get => Selected ? (Color)Application.Current.Resources["Interactive"] : (Color)Application.Current.Resources["GrayDarker"];
            // The setter ignores the assigned value and only raises a change notice.
            set =>
            OnPropertyChanged("SelectionColor");
        }

        public string SelectionIconCode
        {
            get => Selected ? "\uE834" : "\uE835";
        }
    }

}
