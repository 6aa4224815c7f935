/*
 * Data record for one protocol entry about a moved delivery date of a Beleg position: open
 * quantity, new and original Liefertermin, creation time and the mode it was written in.
 */
using System;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit
{
    public class VerfuegbarkeitProtokollItem
    {
        public int ID { get; set; }

        public short Mandant { get; set; }

        public int BelId { get; set; }

        public int BelPosId { get; set; }

        public string Artikelnummer { get; set; }

        public int AuspraegungId { get; set; }

        public decimal MengeBasis { get; set; }

        public DateTime Liefertermin { get; set; }

        public DateTime LieferterminUrsprung { get; set; }

        public DateTime Datum { get; set; }

        /// <summary>
        /// AddProtokoll always overwrites this default with the manager's current status.
        /// </summary>
        public Enums.LieferscheinVerschiebungStatus Status { get; set; } = Enums.LieferscheinVerschiebungStatus.Bestaetigt;
    }
}
