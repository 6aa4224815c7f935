using System.Collections.Generic;
using belnetor.Mde.Next.Data;
using MvvmHelpers;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
	/// <summary>
	/// Abbildung eines Flatitems/Palettenstruktur
	/// </summary>
	public class PaletteSelectFlatItem : ObservableObject
	{
		/// <summary>
		/// Position im Hierarchiebaum
		/// </summary>
		public int HierarchiePositionIndex { get; set; }

		/// <summary>
		/// Stückart
		/// </summary>
		public int StId { get; set; }

		/// <summary>
        /// Versandeheit
        /// </summary>
		public string VeNummer { get; set; }

		/// <summary>
		/// Schlüssel
		/// </summary>
		public string PalKey { get; set; }

		/// <summary>
		/// Artikelnummer
		/// </summary>
		public string Artikelnummer { get; set; }

		/// <summary>
		/// Artikelbezeichnung
		/// </summary>
		public string Bezeichnung1 { get; set; }

		/// <summary>
		/// Menge
		/// </summary>
		public decimal? Menge { get; set; }

		/// <summary>
		/// Mengeneinheit
		/// </summary>
		public string Mengeneinheit { get; set; }


		/// <summary>
		/// Gewicht
		/// </summary>
		public decimal Gewicht { get; set; }

		/// <summary>
		/// The text always has three decimals and follows the current culture, e.g. 1234.5 becomes
		/// "1,234.500" in English.
		/// </summary>
		public string GewichtShow { get => Gewicht.ToString("N3"); set { OnPropertyChanged(nameof(GewichtShow)); } }

		/// <summary>
		/// Freigabe
		/// </summary>
		public int? Freigabestatus { get; set; }

		/// <summary>
		/// EAN-Nummern
		/// </summary>
		public List<string> EANNummern { get; } = new List<string>();

		/// <summary>
		/// Freigabestatusfarbe
		/// </summary>
		public Color FreigabeColor
		{
			get
			{
				// A missing status looks the same as status 2. Values outside 1 to 4 get a
				// transparent colour.
				if (!Freigabestatus.HasValue || Freigabestatus == 2)
					return (Color)Application.Current.Resources["Highlight3"];
				else if (Freigabestatus == 1)
					return (Color)Application.Current.Resources["Highlight2"];
				else if (Freigabestatus == 3)
					return (Color)Application.Current.Resources["Highlight8"];
				else if (Freigabestatus == 4)
					return (Color)Application.Current.Resources["Highlight4"];
				else
					return Color.Transparent;
			}
		}

		private bool _selected;
		public bool Selected
		{
			get { return _selected; }
			set
			{
				// The icon and colour are derived from Selected and raise no events themselves, so
				// they are notified here.
				_selected = value;
				OnPropertyChanged(nameof(Selected));
				OnPropertyChanged(nameof(SelectionIconCode));
				OnPropertyChanged(nameof(SelectionColor));
			}
		}

		public Color SelectionColor
		{
			get { return Selected ? (Color)Application.Current.Resources["Interactive"] : (Color)Application.Current.Resources["GrayDarker"]; }
			// The value passed in is ignored; setting this only raises a refresh.
			set { OnPropertyChanged(nameof(SelectionColor)); }
		}

		public string SelectionIconCode
		{
			get { return Selected ? "\uE834" : "\uE835"; }
		}

		/// <summary>
		/// Vater oder nicht
		/// </summary>
		public bool Vater { get; set; }

		/// <summary>
		/// um was für ein Datensatz handelt es sich
		/// </summary>
		public bool Misch{get;set;}

		/// <summary>
		/// Position oder nicht
		/// </summary>
		public bool Position { get; set; }

		/// <summary>
		/// Wer ist der Vater
		/// </summary>
		public PaletteSelectFlatItem Parent { get; set; }

		/// <summary>
		/// Item
		/// </summary>
		public PalettenItem PaletteItem { get; set; }

		/// <summary>
		/// Sortierreihenfolge
		/// </summary>
		public int SortIndex { get; set; } = 0;

		public int SortIndexSelected { get; set; } = 0;
	}
}
