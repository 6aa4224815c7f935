/*
 * A Xamarin.Forms page shows the header data of an MdeBeleg (titles, delivery date, delivery
 * address, reference numbers) and lets the user edit a memo. A caller creates the page, navigates
 * to it and awaits ClosedTask. Submitting pops the page and completes the task with Memo, while
 * the back button pops it and completes with null. The display strings are computed on each read
 * from MdeBeleg and Sollbeleg, and setting either document raises change notifications for them.
 * The _closing flag is shared by submit and back handling so that the task is completed only once.
 */
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Data.Services;
using belnetor.Mde.Next.Resources;
using MvvmHelpers.Commands;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class MdeBelegKopfInfoPage : ContentPage
    {
        private readonly ISettingsService _settingsService;
        private string _title1;
        private string _title2;
        private MdeBeleg _mdeBeleg;
        private MdeBeleg _mdeSollbeleg;
        private string _memo;
        private bool _lieferadresseVisible;

        /// <summary>
        /// Completed exactly once, by the submit command or the back button. Calling SetResult a
        /// second time would throw, and the _closing flag prevents that.
        /// </summary>
        private readonly TaskCompletionSource<string> _taskCompletionSource = new TaskCompletionSource<string>();

        public Task<string> ClosedTask => _taskCompletionSource?.Task;

        /// <summary>
        /// A Handmodus of 0 gives EndAndExpand. Any other value, or a null MdeUser, gives
        /// StartAndExpand because the lifted comparison null == 0 is false.
        /// </summary>
        public LayoutOptions MdeUserHandMode => _settingsService.MdeUser?.Handmodus == 0
            ? LayoutOptions.EndAndExpand : LayoutOptions.StartAndExpand;

        /// <summary>
        /// Always reads 1. The setter discards the value and only raises a change notification. The
        /// setters of Liefertermin, Lieferadresse and Referenznummer work the same way.
        /// </summary>
        public decimal Progress { get => decimal.One; set => OnPropertyChanged(); }
        public string Title1
        {
            get => _title1;
            set
            {
                _title1 = value;
                OnPropertyChanged();
            }
        }
        public string Title2
        {
            get => _title2;
            set
            {
                _title2 = value;
                OnPropertyChanged();
            }
        }
        public MdeBeleg MdeBeleg
        {
            get => _mdeBeleg;
            set
            {
                _mdeBeleg = value;
                OnPropertyChanged();
                OnPropertyChanged(nameof(Referenznummer));
                OnPropertyChanged(nameof(Liefertermin));
                OnPropertyChanged(nameof(Lieferadresse));
                // Raised after Lieferadresse because _lieferadresseVisible is only updated as a
                // side effect of reading Lieferadresse.
                OnPropertyChanged(nameof(LieferadresseVisible));
            }
        }
        public MdeBeleg Sollbeleg
        {
            get => _mdeSollbeleg;
            set
            {
                _mdeSollbeleg = value;
                OnPropertyChanged();
                OnPropertyChanged(nameof(Referenznummer));
                OnPropertyChanged(nameof(Liefertermin));
                OnPropertyChanged(nameof(Lieferadresse));
                OnPropertyChanged(nameof(LieferadresseVisible));
            }
        }
        public string Memo { get => _memo; set { _memo = value; OnPropertyChanged(); } }

        public string Liefertermin
        {
            // A missing document or a missing date falls back to today's date, so the field never
            // shows empty.
            get => MdeBeleg?.Liefertermin.HasValue == true ? MdeBeleg.Liefertermin.GetValueOrDefault().ToString("dd.MM.yyyy") : DateTime.Now.Date.ToString("dd.MM.yyyy");
            set => OnPropertyChanged();
        }
        public bool LieferadresseVisible { get => _lieferadresseVisible; set { _lieferadresseVisible = value; OnPropertyChanged(); } }
        public string Lieferadresse
        {
            get
            {
                // Reset before the null check, so that a null MdeBeleg also hides the address.
                _lieferadresseVisible = false;

                if (MdeBeleg == null)
                    return null;

                List<string> list = new List<string> { MdeBeleg.A1Anrede, MdeBeleg.A1Name1, MdeBeleg.A1Name2, MdeBeleg.A1Zusatz, MdeBeleg.A1Strasse, $"{MdeBeleg.A1PLZ} {MdeBeleg.A1Ort}" };
                if (!list.Any())
                    list.Add(AppResources.CaptionLieferadresseNoAdresse);

                // Blank parts are dropped and repeated lines collapse. For example, an empty PLZ
                // and an empty Ort give " ", which is whitespace and so is left out.
                var lieferadresse = string.Join(Environment.NewLine, list.Where(a => !string.IsNullOrWhiteSpace(a)).Distinct());

                _lieferadresseVisible = !string.IsNullOrWhiteSpace(lieferadresse);

                return lieferadresse;
            }
            set => OnPropertyChanged();
        }
        public string Referenznummer
        {
            get
            {
                if (MdeBeleg == null && Sollbeleg == null)
                    return null;

                List<string> list = null;

                // Only the case where both documents are null is handled above. With MdeBeleg null
                // and Sollbeleg set, the references of Sollbeleg are listed.
                if ((MdeBeleg == null || MdeBeleg.ReferenzBelID == -1) && Sollbeleg != null)
                {
                    list = new List<string>();
                    // Collects the references of every position of the Sollbeleg, keeping the
                    // first occurrence of each formatted string.
                    foreach (var item in Sollbeleg.Positionen.SelectMany(a => a.Referenzen))
                    {
                        // An Empfaenger "X" with number "42" gives "X: 42".
                        string referenz = string.Join(": ", item.ReferenzA0Empfaenger, item.Referenznummer);
                        if (!list.Contains(referenz))
                            list.Add(referenz);
                    }
                }
                else list = new List<string> { MdeBeleg.Referenznummer };

                return string.Join(Environment.NewLine, list.Where(a => !string.IsNullOrWhiteSpace(a)).Distinct());
            }
            set => OnPropertyChanged();
        }
        public bool EditMemo { get => _editMemo; set { _editMemo = value; OnPropertyChanged(); } }
        bool _editMemo;
        private bool _closing;
        public ICommand SubmitCommand { get => _submitCommand; set { _submitCommand = value; OnPropertyChanged(); } }
        ICommand _submitCommand;

        public MdeBelegKopfInfoPage(ISettingsService settingsService)
        {
            _settingsService = settingsService;
            InitializeComponent();
            SubmitCommand = new AsyncCommand(async () =>
            {
                // The page is popped before the result is set, so the awaiting caller resumes
                // after the page has left the stack. A second submit while the page is popping is
                // ignored, so the page is closed only once.
                if (_closing)
                    return;
                _closing = true;
                // Awaited, so the awaiting caller resumes only after the page has left the
                // navigation stack.
                await Navigation.PopAsync();
                _taskCompletionSource.SetResult(Memo);
            });
        }

        protected override bool OnBackButtonPressed()
        {
            // Returning true suppresses the default back handling. The page pops itself and
            // reports null, meaning no memo was confirmed. A second back press, or one while a
            // submit is popping the page, is ignored.
            if (_closing)
                return true;
            _closing = true;
            base.OnBackButtonPressed();
            // Not awaited, so the null result can reach the caller before the pop animation
            // finishes.
            Navigation.PopAsync();
            _taskCompletionSource.SetResult(null);
            return true;
        }
    }
}
