/*
 * Lets the user view and edit the memo of a document position. The text is loaded lazily from the
 * position, its user field or the article. Two commands switch between modes:
 * SetMemoEditableCommand sets MemoSaveable, and SaveMemoCommand writes the text to the position's
 * Memo and clears MemoSaveable again. MemoEditable and the text box height are derived values that
 * are re-announced whenever MemoSaveable changes.
 */
using MvvmHelpers.Commands;
using System;
using System.Threading.Tasks;
using System.Windows.Input;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Views;
using belnetor.Mde.Next.Data.Services;
using Microsoft.Extensions.DependencyInjection;
using Xamarin.Forms;
using System.Linq;
using Xamarin.Forms.Xaml.Diagnostics;

namespace belnetor.Mde.Next.ViewModels
{
    class PositionInfoMemoViewModel : MdeBaseViewModel
    {
        public MdeBelegPosition MdeBelegPosition { get; set; }

        internal ISettingsService _settingsService;

        public ICommand SaveMemoCommand { get; set; }

        public ICommand SetMemoEditableCommand { get; set; }

        public BelegPositiondetailsPage BelegPositiondetailsPage { get; set; }

        /// <summary>
        /// The setter also raises notifications for MemoEditable and MemoHeightRequest, so their
        /// bindings re-read them each time the mode flips.
        /// </summary>
        private bool _memoSaveable;
        public bool MemoSaveable
        {
            get => _memoSaveable;
            set
            {
                _memoSaveable = value;
                OnPropertyChanged(nameof(MemoSaveable));
                OnPropertyChanged(nameof(MemoEditable));
                OnPropertyChanged(nameof(MemoHeightRequest));
            }
        }

        /// <summary>
        /// Always the inverse of MemoSaveable. The setter ignores the assigned value and only
        /// raises a change notification.
        /// </summary>
        public bool MemoEditable
        {
            get => !MemoSaveable;
            set => OnPropertyChanged(nameof(MemoEditable));
        }

        /// <summary>
        /// Allows 24 per line plus one spare line, and 48 for an empty memo. Lines are counted by
        /// splitting on carriage returns only: "a\r\nb" splits into 2 parts and gives 72, while
        /// text separated only by line feeds counts as one line and gives 48. The setter ignores
        /// its value, and changing Memo does not re-announce this height.
        /// </summary>
        public int MemoHeightRequest
        {
            get => string.IsNullOrWhiteSpace(Memo)
                ? 48
                : (Memo.Split('\r').Length + 1) * 24;
            set => OnPropertyChanged(nameof(MemoHeightRequest));
        }

        private string _memo;
        public string Memo
        {
            get
            {
                // The memo is loaded lazily while no text is cached. Lookup
                // order is the position memo, then the position's USER_MdeMemo field, then the
                // article's field under the lowercase key.
                if (_memo == null && MdeBelegPosition != null)
                {
                    //Belegposition
                    if (!string.IsNullOrWhiteSpace(MdeBelegPosition.Memo))
                        _memo = MdeBelegPosition.Memo;
                    else
                    {
                        if(MdeBelegPosition.UserDefinedFields.Contains("USER_MdeMemo")
                            && !string.IsNullOrWhiteSpace(MdeBelegPosition.UserDefinedFields["USER_MdeMemo"].Value?.ToString()))
                            _memo = MdeBelegPosition.UserDefinedFields["USER_MdeMemo"].Value?.ToString();
                        //Artikel
                        else _memo = MdeBelegPosition.ArtikelItem
                            .UserDefinedFields["USER_MdeMemo".ToLower()].Value?.ToString();
                    }
                }
                // Loading only happens while _memo is null. A memo that resolves to null is
                // therefore looked up again on every read, and assigning null to Memo triggers a
                // fresh lookup on the next read.
                return _memo;
            }
            set
            {
                _memo = value;
                OnPropertyChanged(nameof(Memo));
            }
        }

        /// <summary>
        /// Leaves the position, page, settings service and both commands null, so Memo returns
        /// null.
        /// </summary>
        public PositionInfoMemoViewModel()
        {
        }

        public PositionInfoMemoViewModel(MdeBelegPosition mdeBelegPosition, BelegPositiondetailsPage page)
        {
            // GetService from Microsoft.Extensions.DependencyInjection returns null when no
            // ISettingsService is registered.
            _settingsService = Startup.ServiceProvider.GetService<ISettingsService>();
            MdeBelegPosition = mdeBelegPosition;
            BelegPositiondetailsPage = page;
            SaveMemoCommand =
                new AsyncCommand(() =>
                {
                    // While a save is in progress, a repeated invocation returns at once. The work
                    // itself runs synchronously, and the command always returns a completed task.
                    if (IsBusy)
                        return Task.CompletedTask;

                    try
                    {
                        IsBusy = true;

                        // The text is assigned to the position's Memo property, then MemoSaveable
                        // is cleared so the view returns to read mode. If an exception occurs, its
                        // message is shown and MemoSaveable keeps its value, while IsBusy is reset
                        // in every case.
                        MdeBelegPosition.Memo = Memo;
                        MemoSaveable = false;

                        ShowSuccess(AppResources.MemoGespeichert);
                    }
                    catch (Exception ex)
                    {
                        ShowError(ex.Message);
                    }
                    finally
                    {
                        IsBusy = false;
                    }
    
                    return Task.CompletedTask;
                });
            SetMemoEditableCommand =
                new AsyncCommand(() =>
                {
                    // Setting MemoSaveable to true makes MemoEditable read false and re-announces
                    // the height.
                    MemoSaveable = true;
                    return Task.CompletedTask;
                });
        }
    }
}
