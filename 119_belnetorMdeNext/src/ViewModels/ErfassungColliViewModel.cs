/*
 * Wraps one colli reference for display in a list, deriving its number, weight, batch and serial
 * text from MdeColli, and forwards delete and split requests to the parent list view model.
 */
using System.Threading.Tasks;
using System.Windows.Input;
using belnetor.Mde.Next.Data;
using Newtonsoft.Json;
using MvvmHelpers.Commands;

namespace belnetor.Mde.Next.ViewModels
{
    public class ErfassungColliViewModel : MdeBaseViewModel
    {
        public ErfassungColliListViewModel Parent { get; set; }
        public ICommand DeleteItemCommand { get; set; }
        public ICommand SplitItemCommand { get; set; }

        public MdeBelegPositionReferenzColli MdeColli { get; set; }
        
        /// <summary>
        /// Getters read MdeColli each time; setters ignore the value and only raise change
        /// notifications so bindings re-read it.
        /// </summary>
        public string Number { get => MdeColli?.ReferenzColliID.ToString(); set => OnPropertyChanged(nameof(Number)); }

        /// <summary>
        /// A Menge of 12 shows as "12 kg"; without MdeColli or a Menge the text is just " kg".
        /// </summary>
        public string Weight { get => MdeColli?.Menge + " kg"; set => OnPropertyChanged(nameof(Weight)); }

        public string Chargenummer { get => MdeColli.Charge; set { OnPropertyChanged(nameof(Chargenummer)); } }
        /// <summary>
        /// Visible only when a non-empty batch number is present; the serial number below follows
        /// the same rule.
        /// </summary>
        public bool  ChargenummerVisible { get => string.IsNullOrEmpty(Chargenummer) == false; set => OnPropertyChanged(nameof(ChargenummerVisible)); }


        public string Seriennummer { get => MdeColli.Seriennummer; set { OnPropertyChanged(nameof(Seriennummer)); } }
        public bool SeriennummerVisible { get => string.IsNullOrEmpty(Seriennummer) == false; set => OnPropertyChanged(nameof(SeriennummerVisible)); }



        public ErfassungColliViewModel()
        {
            // Parent must be set before either command runs, since both await its methods with
            // this item.
            DeleteItemCommand = new AsyncCommand(() => DoDeleteItem());
            SplitItemCommand = new AsyncCommand(() => DoSplitItem());
        }

        private async Task DoDeleteItem()
        {
            await Parent.DeleteItem(this);
        }

        private async Task DoSplitItem()
        {
            await Parent.SplitItem(this);
        }

    }

}
