/*
 * Backs one selectable FA document row. Setting Selected raises notifications for the icon and for
 * the colour, which comes from the app's "Interactive" or "GrayDarker" resource, so both stay in
 * step with the selection.
 */
using belnetor.Mde.Next.Data;

namespace belnetor.Mde.Next.ViewModels
{
    public class PpsZeiterfassungFaBelegSelectItemViewModel : MdeBaseViewModel
    {
        bool _selected;

        public FaBelegItem FaBeleg { get; set; }

        public FaBelegPositionItem FaBelegPosition { get; set; }

        public bool Selected 
        {
            get => _selected;
            set 
            {
                _selected = value; 
                OnPropertyChanged(nameof(Selected));
                OnPropertyChanged(nameof(SelectionIconCode));
                OnPropertyChanged(nameof(SelectionColor));
            }
        }
        /// <summary>
        /// The setter ignores its value and only raises a notification, because the colour always
        /// follows Selected.
        /// </summary>
        public Xamarin.Forms.Color SelectionColor 
        { 
            get => Selected? 
                (Xamarin.Forms.Color)Xamarin.Forms.Application.Current.Resources["Interactive"] : (Xamarin.Forms.Color)Xamarin.Forms.Application.Current.Resources["GrayDarker"];
            set => OnPropertyChanged(nameof(SelectionColor)); 
        }

        public string SelectionIconCode { get => Selected ? "\uE834" : "\uE835"; }

        public PpsZeiterfassungFaBelegSelectItemViewModel()
        {
        }

    }
}
