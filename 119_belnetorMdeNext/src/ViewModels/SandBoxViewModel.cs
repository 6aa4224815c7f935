/*
 * View model with a TakePictureCommand property and no behaviour of its own; both constructors
 * pass straight through to MdeBaseViewModel.
 */
using MvvmHelpers.Commands;
using System.Windows.Input;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    public class SandBoxViewModel : MdeBaseViewModel
    {
        public ICommand TakePictureCommand { get; set; }

        public SandBoxViewModel()
            : base()
        {
        }

        public SandBoxViewModel(INavigation nav) : base(nav)
        {
        }
    }
}
