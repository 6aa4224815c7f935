/*
 * Holds the settings of one document type as a flat set of settable properties on top of
 * BelegartShortItem. The only logic is the fixed key returned for user-defined fields. Nullable
 * members can stay null when no value was supplied, while the bool and plain short members always
 * hold a value.
 */
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Integration.Telrirel
{
    public class BelegartEinkaufItem : BelegartShortItem
    {
        /// <summary>
        /// Returns the constant "EKBelegart" for every instance, so user-defined fields for this
        /// type are addressed under that key whatever values the other properties hold.
        /// </summary>
        public override string UserDefinedFieldsClassName
        {
            get
            {
                return "EKBelegart";
            }
        }

        public string BezeichnungReport { get; set; }

        public string Nummernkreis { get; set; }

        public short? NummernkreisArt { get; set; }

        public short? Gleichgewichtsstatistik { get; set; }

        public bool IstInitialbeleg { get; set; }

        public bool IstDialoganlage { get; set; }

        public bool IstSammelbeleg { get; set; }

        public short? StatistikWirkungUmsatz { get; set; }

        public short? StatistikWirkungMenge { get; set; }

        public bool MitFibuUebergabe { get; set; }

        public short? FibuUebergabeMode { get; set; }

        public bool Disposition { get; set; }

        /// <summary>
        /// Each bool flag here is paired with a plain short named with Wirkung. Nothing in this
        /// class ties them together, so a Wirkung value keeps its setting even while its flag is
        /// false.
        /// </summary>
        public short DispositionWirkung { get; set; }

        public bool Lagerbuchung { get; set; }

        public short LagerbuchungWirkung { get; set; }

        public bool GGBestellt { get; set; }

        public short GGBestelltWirkung { get; set; }

        public bool GGGeliefert { get; set; }

        public short GGGeliefertWirkung { get; set; }

        public bool GGRetour { get; set; }

        public short GGRetourWirkung { get; set; }

        public bool GGBerechnet { get; set; }

        public short GGBerechnetWirkung { get; set; }

        public string LBWPositiv { get; set; }

        public string LBWNegativ { get; set; }

        public bool MEKBerechnung { get; set; }

        public bool MitNachweisPflicht { get; set; }

        public bool Archiv { get; set; }

        public bool HatPreis { get; set; }

        public bool Editierbar { get; set; }

        public int? Option { get; set; }

        public short? AnzeigeIndex { get; set; }
    }
}
