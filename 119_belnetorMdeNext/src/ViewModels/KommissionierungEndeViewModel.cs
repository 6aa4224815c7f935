/*
 * Holds the VE number entered at the end of picking and exposes a command that runs SetVE.
 */
using System.Windows.Input;
using belnetor.Mde.Next.DataProviders;
using MvvmHelpers;
using MvvmHelpers.Commands;
using MvvmHelpers.Interfaces;
using Xamarin.Essentials;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
	public partial class KommissionierungEndeViewModel: MdeBaseViewModel
    {
        string _veNummer;
        public string VENummer
        {
            get => _veNummer;
            set { _veNummer = value;
                OnPropertyChanged();
            }
        }

		public ICommand SetVECommand { get; set; }
        public KommissionierungEndeViewModel(INavigation navigation)
        {
            Navigation = navigation;
            // The command parameter is ignored, and the command can run only while VENummer is
            // non-empty at the moment CanExecute is asked.
            SetVECommand = new AsyncCommand(SetVE, _ => !string.IsNullOrEmpty(VENummer));
        }
    }
}
