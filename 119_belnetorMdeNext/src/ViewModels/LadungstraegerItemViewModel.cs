/*
 * Represents one load-carrier row in a list owned by Parent. Each row has a count, a weight
 * derived from that count, and a flag marking it as the carrier for the VE. The row commands hand
 * deletion and the input popup to Parent, so Parent must be set before either command runs.
 */
using System;
using System.Windows.Input;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using MvvmHelpers.Commands;
using MvvmHelpers.Interfaces;
using SignaturePad.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    public class LadungstraegerItemViewModel : MdeBaseViewModel
    {
        public ICommand DeleteCommand { get; set; }
        public LadungstraegerItem Ladungstrager { get; set; }
        int _anzahl = 0;
        bool _istHauptLadungstraeger = false;
        /// <summary>
        /// Gewicht and GewichtShow both depend on Anzahl, so both are announced again whenever it
        /// changes.
        /// </summary>
        public int Anzahl { get => _anzahl; set { _anzahl = value; OnPropertyChanged(nameof(Anzahl)); OnPropertyChanged(nameof(Gewicht));OnPropertyChanged(nameof(GewichtShow)); } }
        public bool IstHauptLadungstraeger { get => _istHauptLadungstraeger; set { _istHauptLadungstraeger = value; OnPropertyChanged(nameof(IstHauptLadungstraeger)); OnPropertyChanged(nameof(Bezeichnung)); } }
        public string LadungstragerKennzeichen => Ladungstrager.Ladungstraeger;
        /// <summary>
        /// The multiplication binds before ??, so a null unit weight gives 0. For example, Anzahl 3
        /// at a unit weight of 12.5 gives 37.5, which GewichtShow displays as 37.500 plus the unit
        /// text, using N3 formatting with the current culture's separators.
        /// </summary>
        public decimal Gewicht => Anzahl * Ladungstrager.Gewicht ?? 0;
        public string GewichtShow => string.Format("{0:N3} {1}", Gewicht, AppResources.PhysikalischeGroesseGewicht);
        public string Bezeichnung
        {
            get
            {
                var bez = Ladungstrager.Bezeichnung;
                // The main carrier gets the resource text appended in parentheses after its name.
                if (_istHauptLadungstraeger)
                    return bez + " (" + AppResources.LadungstraegerFuerVE + ")";
                return bez;
            }
        }

        public LadungstraegerListViewModel Parent { get; set; }
        public ICommand DeleteItemCommand { get; set; }
        public IAsyncCommand SetMengeCommand { get; set; }

        public LadungstraegerItemViewModel()
        {
            DeleteItemCommand = new AsyncCommand(async () => await Parent.DeleteItem(this));
            SetMengeCommand = new AsyncCommand(async () =>
            {
                try
                {
                    var res = await Parent.GetUserInputPopUpValues(this);
                    // A null result means the popup was dismissed, and the row is left unchanged.
                    if (res != null)
                    {
                        // A count of zero or below removes the row instead of storing the count.
                        if (res.ValueInteger <= 0)
                            await Parent.DeleteItem(this);
                        else
                        {
                            // Parent receives the new flag before this row updates its own count
                            // and flag.
                            Parent.RefreshMainLadungstraeger(res.ValueBool);
                            Anzahl = res.ValueInteger;
                            IstHauptLadungstraeger = res.ValueBool;
                        }
                    }
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            });
        }
    }
}
