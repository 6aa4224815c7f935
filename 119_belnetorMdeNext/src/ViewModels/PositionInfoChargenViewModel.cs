/*
 * Wraps the recorded batch and serial-number references of a document position for display. Batch,
 * quantity, expiry and serial number are read straight from the wrapped reference, while unit,
 * decimal places and colli values are set by whoever creates the row. Row heights of 20 or 0 let
 * the view collapse the colli line when it has nothing to show.
 */
using MvvmHelpers;
using System;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;

namespace belnetor.Mde.Next.ViewModels
{
    internal class ArtikelInfoChargenErfasst
    {
        private MdeBelegPositionReferenzCh MdeBelegPositionReferenzCharge { get; }

        public string Mengeneinheit { get; set; }

        public short Dezimalstellen { get; set; }
        public string Charge => MdeBelegPositionReferenzCharge.Charge;
        
        /// <summary>
        /// A missing quantity is shown as zero. A fractional quantity with zero decimals switches
        /// to two, so 1.5 gives "1.50", while 2 with zero decimals gives "2".
        /// </summary>
        public string MengeDisplay
        {
            get
            {
                short dezimalstellen = Dezimalstellen;
                if (Math.Ceiling(MdeBelegPositionReferenzCharge.Menge ?? default(decimal)) != (MdeBelegPositionReferenzCharge.Menge ?? default(decimal)) &&
                    dezimalstellen == 0)
                    dezimalstellen = 2;
                return
                    (MdeBelegPositionReferenzCharge.Menge ?? default(decimal)).ToString($"N{dezimalstellen}");
            }
        }
        public string MengeDisplayCaption => AppResources.CaptionMenge + " (" + Mengeneinheit + ")";
        public string Colli { get; set; }
        public int ColliRowHeight => !string.IsNullOrWhiteSpace(Colli) ? 20 : 0;
        public DateTime? Verfallsdatum => MdeBelegPositionReferenzCharge.Verfallsdatum;

        /// <summary>
        /// The reference must not be null, because Charge, Verfallsdatum and MengeDisplay read it
        /// on every access.
        /// </summary>
        public ArtikelInfoChargenErfasst(MdeBelegPositionReferenzCh positionReferenzCh)
        {
            MdeBelegPositionReferenzCharge = positionReferenzCh;
        }
    }

    internal class ArtikelInfoSeriennummernErfasst
    {
        private MdeBelegPositionReferenzSn MdeBelegPositionReferenzSeriennummer { get; }

        public string Seriennummer => MdeBelegPositionReferenzSeriennummer.Seriennummer;
        public int ColliAnzahl { get; set; }
        public int ColliRowHeight => ColliAnzahl > 0 ? 20 : 0;

        /// <summary>
        /// Seriennummer reads from this reference on every access, so it must not be null.
        /// </summary>
        public ArtikelInfoSeriennummernErfasst(MdeBelegPositionReferenzSn positionReferenzSn)
        {
            MdeBelegPositionReferenzSeriennummer = positionReferenzSn;
        }
    }
}
