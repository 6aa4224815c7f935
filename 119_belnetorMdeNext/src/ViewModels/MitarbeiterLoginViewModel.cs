/*
 * Holds the employee for a login screen. MatchCode and Nummer read and write through to a
 * MitarbeiterItem that is created on first access, and the card number list is also created on
 * first access, so bindings never get null for either.
 */
using System.Collections.Generic;
using belnetor.Mde.Next.Data;
using MvvmHelpers;
using MvvmHelpers.Interfaces;
using Xamarin.Forms.Internals;

namespace belnetor.Mde.Next.ViewModels
{
	[Preserve(AllMembers = true)]
	public class MitarbeiterLoginViewModel : MdeBaseViewModel
	{   
        /// <summary>
		/// Mitarbeiter
		/// </summary>
		public MvvmHelpers.Interfaces.IAsyncCommand SelectMitarbeiterCommand { get; set; }

		/// <summary>
		/// Mitarbeiter
		/// </summary>
		public MvvmHelpers.Interfaces.IAsyncCommand InputMitarbeiterCommand { get; set; }

		/// <summary>
		/// Mitarbeiter
		/// </summary>
		public MvvmHelpers.Interfaces.IAsyncCommand LoginMitarbeiterCommand { get; set; }

		/// <summary>
		/// Mitarbeitername
		/// </summary>
		public string MatchCode
		{
			get { return Mitarbeiter?.Matchcode; }
			// The setter writes into Mitarbeiter, whose getter creates an item if none is set, so
			// assigning a value before any employee exists works.
			set { Mitarbeiter.Matchcode = value; OnPropertyChanged(nameof(MatchCode)); }
		}

		/// <summary>
		/// Mitarbeiternummer
		/// </summary>
		public string Nummer
		{
			get { return Mitarbeiter?.Nummer; }
			set { Mitarbeiter.Nummer = value; OnPropertyChanged(nameof(Nummer)); }
		}

		/// <summary>
		/// Liste der Kartennummern
		/// </summary>
		private List<string> _kartennummern;
		public List<string> Kartennummern
		{
			get
			{
				if (_kartennummern == null)
					_kartennummern = new List<string>();

				return _kartennummern;
			}
			set { _kartennummern = value; OnPropertyChanged(nameof(Kartennummern)); }
		}

		/// <summary>
		/// Mitarbeiter
		/// </summary>
		private MitarbeiterItem _mitarbeiter;
		public MitarbeiterItem Mitarbeiter
		{
			get {
				if (_mitarbeiter == null)
					_mitarbeiter = new MitarbeiterItem();
				return _mitarbeiter;
			}

			set { _mitarbeiter = value;
				// MatchCode and Nummer are read from the employee, so replacing it must announce
				// them too; assigning null makes the next get create an empty item.
				OnPropertyChanged(nameof(Mitarbeiter)); 
				OnPropertyChanged(nameof(MatchCode));
				OnPropertyChanged(nameof(Nummer));
			}
		}

        public MitarbeiterLoginViewModel()
        {
			
		}

    }
}
