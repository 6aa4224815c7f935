/*
 * Shows a memo for viewing or editing and returns the final text to the caller through ClosedTask,
 * which completes once the page is closed. The submit command pops the page and then completes the
 * task with Memo, while the hardware back button completes it with null. The reset command clears
 * the memo, can also clear the error stored for the current MdeBeleg in the database, and then
 * closes through the submit path. The shared _submitted flag lets only the first of these close
 * paths complete the task.
 */
using System;
using System.Threading.Tasks;
using System.Windows.Input;
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.ViewModels;
using MvvmHelpers.Commands;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Xamarin.CommunityToolkit.Converters;
using belnetor.Mde.Next.Data.Services;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class MemoPage
    {
        private readonly ISettingsService _settingsService;
        /// <summary>
        /// A TaskCompletionSource may be completed only once, since a second SetResult throws
        /// InvalidOperationException, which is why every close path checks _submitted first.
        /// </summary>
        private readonly TaskCompletionSource<string> _taskCompletionSource = new TaskCompletionSource<string>();
        public Task<string> ClosedTask => _taskCompletionSource?.Task;

        /// <summary>
        /// Handmodus 0 aligns the content at the end and any other value at the start; a null
        /// MdeUser also yields StartAndExpand, because the lifted comparison of null with 0 is
        /// false.
        /// </summary>
        public LayoutOptions MdeUserHandMode => _settingsService.MdeUser?.Handmodus == 0 ? LayoutOptions.EndAndExpand : LayoutOptions.StartAndExpand;
        /// <summary>
        /// Always reads as 1, and an assignment only raises PropertyChanged, so bindings re-read
        /// the same value.
        /// </summary>
        public decimal Progress
        {
            get => Decimal.One;
            set => OnPropertyChanged("Progress");
        }

        private MdeBeleg _mdeBeleg;
        public MdeBeleg MdeBeleg
        {
            get => _mdeBeleg;
            set
            {
                _mdeBeleg = value;
                OnPropertyChanged("MdeBeleg");
            }
        }

        private string _memo;
        public string Memo
        {
            get => _memo;
            set
            {
                _memo = value;
                OnPropertyChanged("Memo");
            }
        }

        private string _title1;
        public string Title1
        {
            get => _title1;
            set
            {
                _title1 = value;
                OnPropertyChanged("Title1");
            }
        }

        private string _title2;
        public string Title2
        {
            get => _title2;
            set
            {
                _title2 = value;
                OnPropertyChanged("Title2");
            }
        }

        private bool _isEditMode;
        public bool IsEditMode
        {
            get => _isEditMode;
            set
            {
                _isEditMode = value;
                OnPropertyChanged("IsEditMode");
            }
        }

        private Constants.ClearMemoMode _clearMemoMode;
        public Constants.ClearMemoMode ClearMemoMode
        {
            get => _clearMemoMode;
            set
            {
                _clearMemoMode = value;
                OnPropertyChanged("ClearMemoMode");
                // ClearMemoAllowed is computed from ClearMemoMode, so it has to be announced here,
                // or bindings to it would keep the old value.
                OnPropertyChanged("ClearMemoAllowed");
            }
        }

        /// <summary>
        /// Clearing is allowed for every mode except the one whose underlying value is zero.
        /// </summary>
        public bool ClearMemoAllowed => ClearMemoMode != 0;

        private ICommand _submitCommand;
        /// <summary>
        /// Shared by the submit command and OnBackButtonPressed, so it is set by whichever path
        /// closes the page first.
        /// </summary>
        private bool _submitted;
        public ICommand SubmitCommand
        {
            get => _submitCommand;
            set
            {
                _submitCommand = value;
                OnPropertyChanged("SubmitCommand");
            }
        }

        private ICommand _resetMemoCommand;
        public ICommand ResetMemoCommand
        {
            get => _resetMemoCommand;
            set
            {
                _resetMemoCommand = value;
                OnPropertyChanged("ResetMemoCommand");
            }
        }

        public MemoPage(ISettingsService settingsService)
        {
            _settingsService = settingsService;
            InitializeComponent();
            // The page is popped before the result is set, so code awaiting ClosedTask resumes
            // after the page has left the navigation stack; a second submit is ignored.
            SubmitCommand = new AsyncCommand(async () =>
            {
                if (_submitted) return;
                _submitted = true;
                await Navigation.PopAsync();
                _taskCompletionSource.SetResult(Memo);
            });

            ResetMemoCommand = new AsyncCommand(async () =>
            {
                await ClearMdeMemo();
                // The submit lambda takes no parameter, so the argument is not used and the caller
                // receives the now-null Memo; if the page was already submitted, this does
                // nothing.
                SubmitCommand.Execute(Memo);
            });
        }

        private async Task ClearMdeMemo()
        {
            try
            {
                // Memo is cleared before the database call, so it stays null even if that call
                // fails; the exception is only shown, so the reset still goes on to submit.
                Memo = null;

                // Only ClearDatabase with a loaded MdeBeleg touches the database; any other
                // nonzero mode just empties the local text.
                if (ClearMemoMode == Constants.ClearMemoMode.ClearDatabase && MdeBeleg != null)
                {
                    var provider = new MdeBelegDataProvider(Navigation);
                    await provider.ClearError(MdeBeleg.SessionID, MdeBeleg.MachineID, MdeBeleg.MdeBelID);
                    new MdeBaseViewModel().ShowSuccess(AppResources.ClearErrorErfolgreich);
                }
            }
            catch (Exception ex)
            {
                new MdeBaseViewModel().ShowError(ex.Message);
            }
        }

        protected override bool OnBackButtonPressed()
        {
            // Returning true marks the back press as handled, so the pop and the null result here
            // are the only close path. A back press after a submit or an earlier back is ignored.
            if (_submitted) return true;
            _submitted = true;
            base.OnBackButtonPressed();
            // The pop is not awaited here, so, unlike submit, the null result may reach the caller
            // before the page has left the stack.
            Navigation.PopAsync();
            _taskCompletionSource.SetResult(null);
            return true;
        }
    }
}
