/*
 * Chooses how each order item in a batch selection list is drawn and holds that item's bindable
 * state. The template selector reads the item's Mode to pick one of two templates. The item view
 * model wraps a FaBelegZeitItem and derives its display texts from it. It also turns its Selected
 * flag into a colour and an icon code, which the bound view re-reads whenever Selected changes.
 */
using belnetor.Mde.Next.Data;
using MvvmHelpers;
using System.Windows.Input;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    public class PpsZeitBatchSelectFaDataTemplateSelector : DataTemplateSelector
    {
        public DataTemplate ErfasstTemplate { get; set; }
        public DataTemplate StammdatenTemplate { get; set; }

        protected override DataTemplate OnSelectTemplate(object item, BindableObject container)
        {
            // The direct cast means every item in the bound list must be this view model; any
            // other type throws InvalidCastException here.
            PpsZeitBatchSelectFaItemViewModel vm = (PpsZeitBatchSelectFaItemViewModel)item;

            // Only Erfasst picks the first template; every other mode falls through to the
            // Stammdaten one.
            if (vm.Mode == PpsZeitSelectFaMode.Erfasst)
                return ErfasstTemplate;

            return StammdatenTemplate;
        }
    }

    public class PpsZeitBatchSelectFaItemViewModel : BaseViewModel
    {
        private ICommand _deleteItemCommand;

        public ICommand DeleteItemCommand {
            get {
                return _deleteItemCommand;
            }
            set {
                _deleteItemCommand = value;

                OnPropertyChanged(nameof(DeleteItemCommand));
            }
        }

        /// <summary>
        /// Unlike its neighbours, this raises no change notification.
        /// </summary>
        public PpsZeitSelectFaMode Mode { get; set; }

        private bool _erfassungMode;
        public bool ErfassungMode
        {
            get
            {
                return _erfassungMode;
            }

            set
            {
                _erfassungMode = value;

                OnPropertyChanged(nameof(ErfassungMode));
            }
        }

        public int? FaBelId { get { return FaBeleg?.BelId; } }
        /// <summary>
        /// The shown text joins both fields, e.g. number 4711 and matchcode Bolt give "4711 -
        /// Bolt".
        /// </summary>
        public string Artikelnummer { get { return FaBeleg.Artikelnummer + " - " + FaBeleg.Matchcode; } }
        public string Matchcode { get { return FaBeleg.Matchcode; } }

        private bool _selected;
        public bool Selected
        {
            get
            {
                return _selected;
            }

            set
            {
                _selected = value;
                OnPropertyChanged(nameof(Selected));
                // Icon and colour are computed from Selected and have no backing field, so these
                // extra notifications are what make the view read them again.
                OnPropertyChanged(nameof(SelectionIconCode));
                OnPropertyChanged(nameof(SelectionColor));
            }
        }

        /// <summary>
        /// Both colours come from the application resource dictionary by key; the setter ignores
        /// its value and only raises the notification again.
        /// </summary>
        public Color SelectionColor { get => Selected ? (Color)Application.Current.Resources["Interactive"] : (Color)Application.Current.Resources["GrayDarker"]; set => OnPropertyChanged(nameof(SelectionColor)); }
        public string SelectionIconCode { get => Selected ? "\uE834" : "\uE835"; }

        private FaBelegZeitItem _faBeleg;

        public FaBelegZeitItem FaBeleg
        {
            get
            {
                return _faBeleg;
            }
            set
            {
                _faBeleg = value;

                OnPropertyChanged(nameof(FaBeleg));
            }
        }
    }
}
