/*
 * Row of abaAktiveChargen keyed only by RecordId, recording a charge for an article at an
 * Arbeitsplatz, with begin user and date, optional end user and date, and optional Versandeinheit,
 * Belegjahr and FaBelID.
 */
using System;
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [SqlTableInstructionAttribute("abaAktiveChargen")]
    public class AktiveChargenItem
    {
        public string Arbeitsplatz { get; set; } = "";

        public string Artikelnummer { get; set; } = "";
        public string BeginnBearbeiter { get; set; } = "";
        public short Mandant { get; set; }
        public DateTime BeginnDatum { get; set; }
        /// <summary>
        /// EndeDatum is nullable while BeginnDatum is not, so a row can exist with a begin and no
        /// end.
        /// </summary>
        public DateTime? EndeDatum { get; set; }
        public string EndeBearbeiter { get; set; }
        public string Charge { get; set; } = "";
        public long? Versandeinheit { get; set; }
        public short? Belegjahr { get; set; }

        public Guid RowGuid { get; set; }

        public int? FaBelID { get; set; }
        public int AuspraegungID { get; set; }
        [KeyAttribute]
        public int RecordId { get; set; }
        public AktiveChargenItem Clone()
        {
            return (AktiveChargenItem)(this.MemberwiseClone());
        }
    }
}
