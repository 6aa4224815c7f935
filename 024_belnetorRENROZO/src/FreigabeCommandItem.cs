/*
 * Carries the parameters of one release status change for an article variant of a mandant, such as
 * the target status, comment, reason, measure, user and flags for pallets and recursion.
 */
using System;
using belnetor.Shared.Data;

namespace belnetor.RENROZO
{
    public class FreigabeCommandItem
    {
        public short Mandant { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }
        public belnetor.Shared.FreigabeStatus FreigabeStatus { get; set; }
        /// <summary>
        /// Defaults to true and is the only property here that carries SqlIgnoreProperty.
        /// </summary>
        [SqlIgnoreProperty]
        public bool ReQueryNewStatus { get; set; } = true;
        public FreigabeStatusCommand FreigabeStatusNeu { get; set; }
        public string Kommentar { get; set; }
        public bool MitPaletten { get; set; }
        public bool NurPalettenInBestand { get; set; }
        public bool Rekursiv { get; set; }
        public string StatusBenutzer { get; set; }
        public DateTime? StatusDatum { get; set; }
        public string Benutzer { get; set; }
        public int Grund { get; set; }
        public string GrundBezeichnung { get; set; }
        public string Massnahme { get; set; }
    }
}
