/*
 * Wraps one serial-number record for a list owned by a SeriennummernViewModel, exposing its
 * number, a selection flag with derived icon and color, a warning flag and a color chosen from
 * database state and the record's status. Deleting is handed back to the parent, which holds the
 * delete logic. Colors are looked up by key in the application's resource dictionary each time
 * they are read.
 */
using System;
using System.Windows.Input;
using belnetor.Mde.Next.Data;
using MvvmHelpers;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    public class SeriennummerItemViewModel : BaseViewModel
    {
        public ICommand DeleteItemCommand
        {
            get => _deleteItemCommand;
            private set
            {
                _deleteItemCommand = value;
                OnPropertyChanged(nameof(DeleteItemCommand));
            }
        }

        public SeriennummernMode Mode { get; set; }

        /// <summary>
        /// Yields null while no SeriennummerItem is set.
        /// </summary>
        public string Seriennummer => SeriennummerItem?.Seriennummer;

        public bool Selected
        {
            get => _selected;
            // Raises change notices for the icon and color as well, because both are computed from
            // this flag and bindings would otherwise keep the old values.
            set
            {
                _selected = value;
                OnPropertyChanged(nameof(Selected));
                OnPropertyChanged(nameof(SelectionIconCode));
                OnPropertyChanged(nameof(SelectionColor));
            }
        }

        public Color SelectionColor
        {
            get => Selected
               ? (Color)Application.Current.Resources["Interactive"]
               : (Color)Application.Current.Resources["GrayDarker"];
            set => OnPropertyChanged(nameof(SelectionColor));
        }

        public string SelectionIconCode => Selected ? "\ue834" : "\ue835";

        public SeriennummerItem SeriennummerItem
        {
            get => _serienNrItem;
            set
            {
                _serienNrItem = value;
                OnPropertyChanged(nameof(SeriennummerItem));
            }
        }

        public bool NotInBestandWarning
        {
            get => _notInBestandWarning;
            set
            {
                _notInBestandWarning = value;
                OnPropertyChanged(nameof(NotInBestandWarning));
            }
        }

        public Color FreigabeColor
        {
            get
            {
                // Without RVB the status is ignored and every item gets the same color.
                if (!DatabaseState.HasRvb)
                    return (Color)Application.Current.Resources["Highlight8"];

                // A null status falls back to 2, so it is colored like the "no release required"
                // case; values outside 1 to 4 give Transparent.
                return (SeriennummerItem.Freigabestatus ?? 2) switch
                {
                    //Keine Freigabe verlangt
                    2 => (Color)Application.Current.Resources["Highlight3"],

                    //Freigabe verlangt
                    1 => (Color)Application.Current.Resources["Highlight2"],

                    //Keine Freigabe im RVB aber Cache-Eintrag vorhanden
                    3 => (Color)Application.Current.Resources["Highlight8"],

                    //Keine Freigabe im RVB aber erloschener Cache-Eintrag vorhanden (d.h. Artkl. ist nicht mehr oder noch nicht im RVB freigegeben)
                    4 => (Color)Application.Current.Resources["Highlight4"],

                    _ => Color.Transparent
                };
            }
        }

        private ICommand _deleteItemCommand;
        private bool _selected;
        private SeriennummerItem _serienNrItem;
        private readonly SeriennummernViewModel _parent;
        private bool _notInBestandWarning;

        public SeriennummerItemViewModel(SeriennummernViewModel parent)
        {
            _parent = parent;

            // The parent's selection must be set before its delete command runs, because that
            // command is handed no argument. Any exception is shown through the parent rather than
            // thrown to the UI.
            DeleteItemCommand = new Command(() =>
            {
                try
                {
                    _parent.SelectedObject = this;
                    _parent.ItemDeleteCommand?.Execute(null);
                }
                catch (Exception ex)
                {
                    _parent.ShowError(ex.Message);
                }
            });
        }

        /// <summary>
        /// Shallow copy: the clone shares the parent, the SeriennummerItem and the same command
        /// object, whose lambda still refers to the original instance.
        /// </summary>
        public SeriennummerItemViewModel Clone() => (SeriennummerItemViewModel)MemberwiseClone();
    }
}
