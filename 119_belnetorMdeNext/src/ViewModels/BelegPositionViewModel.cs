/*
 * Presents one document position, together with its document type, as a display row. Every getter
 * reads through MdeBelegPosition on each access, so nothing is cached. The setters on
 * LieferterminHeight, Liefertermin and SollChargen ignore the value and only raise
 * PropertyChanged, so a view re-reads the getter. Quantity and fulfilment members pick their
 * source with Parent.IstSollBelegBool: a target document uses its own position, and otherwise the
 * linked SollBelegPosition is used. The delete command is stored as passed in.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Input;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    /// <summary>
    /// One instance is built per position row; it holds references rather than copies, so a change
    /// to the position shows only after PropertyChanged is raised for the affected name.
    /// </summary>
    public class BelegPositionViewModel : MdeBaseViewModel
    {
        public MdeBelegartenItem MdeBelegart { get; set; }
        public MdeBelegPosition MdeBelegPosition { get; set; }
        public ICommand DeletePositionCommand { get; set; }
        public BelegPositionViewModel(MdeBelegartenItem mdeBelegart, MdeBelegPosition mdeBelPos, ICommand deleteCommand)
        {
            this.MdeBelegart = mdeBelegart;
            this.MdeBelegPosition = mdeBelPos;
            this.DeletePositionCommand = deleteCommand;
        }

        public string ScanValue => MdeBelegPosition?.ScanValue;
        public string Artikelnummer => MdeBelegPosition?.Artikelnummer;
        public string EANNummer => MdeBelegPosition?.EANNummer;
        public string Bezeichnung1 => MdeBelegPosition?.Bezeichnung1;
        public string Bezeichnung3 => MdeBelegPosition?.Bezeichnung3;
        public string Bezeichnung4 => MdeBelegPosition?.Bezeichnung4;
        public string Bezeichnung5 => MdeBelegPosition?.Bezeichnung5;
        public string Bezeichnung6 => MdeBelegPosition?.Bezeichnung6;
        public string Bezeichnung7 => MdeBelegPosition?.Bezeichnung7;

        /// <summary>
        /// Returns AuspraegungText only when the article has a non-blank Variante; otherwise it
        /// returns null even if a text exists.
        /// </summary>
        public string AuspraegungText => !string.IsNullOrWhiteSpace(MdeBelegPosition?.ArtikelItem?.Variante) ? MdeBelegPosition?.AuspraegungText : null;

        /// <summary>
        /// Gives 18 when a delivery date string exists and 0 otherwise, so the date line collapses
        /// for positions without a date.
        /// </summary>
        public int LieferterminHeight { get => !string.IsNullOrWhiteSpace(this.Liefertermin) ? 18 : 0; set
            {
                this.OnPropertyChanged(nameof(LieferterminHeight));
            }
        } 

        /// <summary>
        /// A missing date yields null, which LieferterminHeight turns into height 0.
        /// </summary>
        public string Liefertermin { get => MdeBelegPosition?.Liefertermin != null ? MdeBelegPosition?.Liefertermin.GetValueOrDefault().ToString("dd.MM.yyyy") : null;
            set
            {
                this.OnPropertyChanged(nameof(Liefertermin));
            }
        }

        public string SollChargen
        {
            get
            {
                // Reads MdeBelegart without a null check, so a document type must be set before
                // this getter runs.
                if (this.MdeBelegart.SollChargenModus == (int)MdeBelegartenItem.SollChargenModi.Keine)
                    return null;

                if (MdeBelegPosition == null)
                    return null;

                // Collects the batches of all references into one sequence; no references or no
                // batches gives null below.
                var allChargen = this.MdeBelegPosition.Referenzen.SelectMany(a => a.Chargen);
                if (!allChargen.Any())
                    return null;

                // Each batch is shown with its quantity formatted to MengeBasisNKS decimals. For
                // example, Charge "A1" with Menge 2.5 and NKS 2 gives "A1 (2.50)", with the
                // culture's decimal separator; a missing NKS formats with no decimals.
                var chargenStrings = allChargen.Select(a => $"{a.Charge} ({a.Menge.GetValueOrDefault().ToString($"N{this.MdeBelegPosition.MengeBasisNKS.GetValueOrDefault()}")})");
                // The base unit is added, for example " (kg)", only when it differs from the
                // position's unit, because the batch quantities are in the base unit.
                string mengeBasisEinheit = (this.MdeBelegPosition.MengeBasiseinheit != this.MdeBelegPosition.Mengeneinheit) ? $" ({this.MdeBelegPosition.MengeBasiseinheit})" : "";
                return $"{AppResources.CaptionCharge}{mengeBasisEinheit}: " + String.Join(", ", chargenStrings);
            }
            set
            {
                this.OnPropertyChanged(nameof(SollChargen));
            }
        }

        /// <summary>
        /// A null Menge counts as 0 and a missing MengeNKS rounds to whole numbers, so this never
        /// returns null. For example, 2.456 with NKS 2 gives 2.46. Decimal Math.Round rounds
        /// midpoints to even, so 2.5 with NKS 0 gives 2. MdeBelegPosition must not be null here.
        /// </summary>
        public decimal? Menge => Math.Round(MdeBelegPosition.Menge.GetValueOrDefault(), (int)MdeBelegPosition.MengeNKS.GetValueOrDefault());
        public decimal? RestMenge => Math.Round(MdeBelegPosition.RestMenge.GetValueOrDefault(), (int)MdeBelegPosition.MengeNKS.GetValueOrDefault());
        /// <summary>
        /// Actual documents show the raw, unrounded and possibly null Menge; target documents
        /// always show 0.
        /// </summary>
        public decimal? ErfassteMenge => !MdeBelegPosition.Parent.IstSollBelegBool ? (decimal?)MdeBelegPosition.Menge : (decimal)0;
        /// <summary>
        /// A negative remainder means more was booked than required and uses the "Error" resource
        /// colour; both keys must exist in the application resources.
        /// </summary>
        public Color RestMengeColor => RestMenge < 0 ? (Color)Application.Current.Resources["Error"] : (Color)Application.Current.Resources["GrayDarker"];

        public string Ladungstraeger
        {
            get
            {
                if (MdeBelegPosition == null)
                    return null;

                // A pallet item takes precedence and shows only its shipping unit.
                if (MdeBelegPosition.PaletteItem != null)
                    return MdeBelegPosition.PaletteItem.Versandeinheit.ToString();

                // Ordering by the bool puts non-main carriers first and the main carrier last;
                // Distinct keeps the first occurrence of each name. An empty list yields an empty
                // string, not null.
                return string.Join(", ",
                    MdeBelegPosition.Ladungstraeger
                        .Where(a => a.Typ == (int)MdeBelegPositionLadungstraegerTypen.Versandeinheit)
                        .OrderBy(a => a.IstHauptLadungstraeger)
                        .Select(a => a.Ladungstraeger)
                        .Distinct());
            }
        }

        public string Versandeinheit
        {
            get
            {
                if (MdeBelegPosition == null)
                    return null;

                if (MdeBelegPosition.PaletteItem == null)
                    return null;

                return MdeBelegPosition.PaletteItem.Versandeinheit.ToString();
            }
        }

        public bool IsLockedByAnotherUser => MdeBelegPosition.IsLockedByAnotherUser;

        public string LockedByUser
        {
            get
            {
                if (String.IsNullOrWhiteSpace(MdeBelegPosition.InBearbeitung))
                    return null;

                return MdeBelegPosition.InBearbeitung.Contains("\\") ? MdeBelegPosition.InBearbeitung.Split('\\')[1] : MdeBelegPosition.InBearbeitung;
            }
        }

        public string VENummer {
            // LagerplatzPosition Bestandswirkung -1 (Entnahme Ziellagerplatz inkl. PalettenItem) > Versandeinheit
            // OrderSupply Bestandswirkung 1: PalettenBatchId>Neu > Versandeinheit 
            // MdeBuchungen DR14 Bestandswirkung 1: PalettenBatchId>Versandeinheit
            // StorageInventory Bestandswirkung 0 (Einlagerung Quelllagerplatz inkl. PalettenItem) > Versandeinheit
            get
            {
                if (MdeBelegPosition == null)
                    return null;

                // A shipping unit of 0 counts as unset, so the code falls through to the batch id
                // and finally to the NewNVE resource text.
                if (MdeBelegPosition.PaletteItem != null && MdeBelegPosition.PaletteItem.Versandeinheit != 0)
                    return MdeBelegPosition.PaletteItem.Versandeinheit.ToString(); // Versandeinheit kann mit Bestandswirkung -1 sowie auch 1 gefüllt sein. PaletteItem kann bei Bestandswirkung 0 gefüllt sein.

                if (!String.IsNullOrWhiteSpace(MdeBelegPosition.PaletteItemBatchId)) // R071 setzt keine Paletten-Versandeinheit.
                    return this.MdeBelegPosition.PaletteItemBatchId;

                return AppResources.NewNVE;
            }
        }

        public string Lagerplatz
        {
            get
            {
                if (this.MdeBelegart == null || MdeBelegPosition == null)
                    return null;

                string result;
                // Bestandswirkung chooses the location. With -1, the pallet's location is used,
                // else the position's location. With 0, the pallet's location is used, else the
                // origin location. With 1, the position's location is used. Any other value
                // returns null directly, skipping the fallback below.
                switch (this.MdeBelegart.Bestandswirkung)
                {
                    case -1:
                        result = MdeBelegPosition.PaletteItem != null ? MdeBelegPosition.PaletteItem.LagerPlatz?.Kurzbezeichnung : MdeBelegPosition.Lagerplatz?.Kurzbezeichnung;
                        break;
                    case 0:
                        result = MdeBelegPosition.PaletteItem != null ? MdeBelegPosition.PaletteItem.LagerPlatz?.Kurzbezeichnung : MdeBelegPosition.HerkunftLagerplatz?.Kurzbezeichnung;
                        break;
                    case 1:
                        result = MdeBelegPosition.Lagerplatz?.Kurzbezeichnung;
                        break;
                    default:
                        return null;
                }

                if (String.IsNullOrWhiteSpace(result))
                    result = MdeBelegPosition.Lagerplatz?.Kurzbezeichnung; // es kann z.B. bei Bestandswirkung 0 vorberechneter Lagerplatz wie eine LastLineFilling in arGetLookupDefaultValue Routine geliefert worden sein

                return result;
            }
        }

        /// <summary>
        /// Uses the precomputed short names: Bestandswirkung 0 shows the origin location, and every
        /// other value, including a missing one, shows the position's location.
        /// </summary>
        public string LagerplatzSollPosition => (this.MdeBelegart == null || MdeBelegPosition == null) ? null : (this.MdeBelegart.Bestandswirkung != 0 ? MdeBelegPosition.KurzbezeichnungLagerplatz : MdeBelegPosition.KurzbezeichnungHerkunftsLPKennung);

        public string Mengeneinheit => MdeBelegPosition?.Mengeneinheit;

        public decimal? MengeVerarbeitet // R061 bucht Menge von Eigen-Position (Sollbeleg), R071 hingegen von Mutter-Position, also der Soll-Position, die in Ist-Position = MengeNKS bzw. Such-MengenNKS aufgelöst wird. Bei R012 besteht die Menge der IstPositions viel eher aus übriggebliebener Menge-RestMenge-MengeNKS der Soll-Position, somit kann auch nicht die SumMenge der IstPositions verwendet werden.
        {
            get
            {
                // Rounds with this position's MengeNKS even when the quantity comes from the
                // linked target position; actual positions without a link report 0.
                if (MdeBelegPosition.Parent.IstSollBelegBool)
                    return Math.Round(MdeBelegPosition.MengeVerarbeitet.GetValueOrDefault(), (int)MdeBelegPosition.MengeNKS.GetValueOrDefault());

                if (MdeBelegPosition.SollBelegPosition != null)
                    return Math.Round(MdeBelegPosition.SollBelegPosition.MengeVerarbeitet.GetValueOrDefault(), (int)MdeBelegPosition.MengeNKS.GetValueOrDefault());

                return (decimal)0;
            }
        }

        public bool Fullfilled
        {
            get
            {
                // This and the two flags below follow the same order as MengeVerarbeitet: own
                // value on target documents, then the linked target position, else false.
                if (MdeBelegPosition.Parent.IstSollBelegBool)
                    return MdeBelegPosition.Fullfilled;

                if (MdeBelegPosition.SollBelegPosition != null)
                    return MdeBelegPosition.SollBelegPosition.Fullfilled;

                return false;
            }
        }

        public bool FullfilledOwnPosition
        {
            get
            {
                if (MdeBelegPosition.Parent.IstSollBelegBool)
                    return MdeBelegPosition.FullfilledOwnPosition;

                if (MdeBelegPosition.SollBelegPosition != null)
                    return MdeBelegPosition.SollBelegPosition.FullfilledOwnPosition;

                return false;
            }
        }

        public bool Overfilled
        {
            get
            {
                if (MdeBelegPosition.Parent.IstSollBelegBool)
                    return MdeBelegPosition.Overfilled;

                if (MdeBelegPosition.SollBelegPosition != null)
                    return MdeBelegPosition.SollBelegPosition.Overfilled;

                return false;
            }
        }

        public Color FarbeIdColor 
        {
            get
            {
                // The linked target position's colour overrides the position's own colour; a null
                // hex string gives a transparent colour.
                string farbeIdHex = MdeBelegPosition.SollBelegPosition != null ? MdeBelegPosition.SollBelegPosition.FarbeIdHex : MdeBelegPosition.FarbeIdHex;
                return farbeIdHex == null ? Color.Transparent : Color.FromHex(farbeIdHex);
            }
        }
    }
}
