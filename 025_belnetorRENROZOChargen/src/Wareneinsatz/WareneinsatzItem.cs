/*
 * Holds one row for Dapper through DapperEntity. Most properties come in pairs, a plain one and a
 * WE-prefixed one with the same suffix, such as Charge and WECharge or Menge and WEMenge. This
 * mirrors ChargenWareneinsatzItem, where the WE columns hold the input batch and the plain ones
 * the batch that received it. Nullable types let NULL columns map without error.
 */
using System;
using belnetor.Shared.Data;
using belnetor.Data;

namespace belnetor.RENROZO.Chargen.Wareneinsatz
{
    public class WareneinsatzItem : DapperEntity
    {
        #region Public Properties

        public int ID { get; set; }

        public short Mandant { get; set; }

        public int ConnID { get; set; }
        
        public int JobID { get; set; }

        public short Modus { get; set; }

        public int? ParentID { get; set; }

        public int? StrukturID { get; set; }

        public int? Ebene { get; set; }

        public string RootCharge { get; set; }

        public string RootSeriennummer { get; set; }

        public int? AnzahlWE { get; set; }

        public string Artikelnummer { get; set; }

        public int AuspraegungID { get; set; }

        public string Matchcode { get; set; }

        public string Charge { get; set; }

        public string Seriennummer { get; set; }

        /// <summary>
        /// Menge and WEMenge are nullable decimals, so arithmetic on them yields null when either
        /// side is missing.
        /// </summary>
        public decimal? Menge { get; set; }

        public string WEArtikelnummer { get; set; }

        public int WEAuspraegungID { get; set; }

        public string WEMatchcode { get; set; }

        public string WECharge { get; set; }

        public string WESeriennummer { get; set; }

        public decimal? WEMenge { get; set; }

        public string Bemerkungen { get; set; }

        public DateTime? Datum { get; set; }

        public int? FABelID { get; set; }

        public string Arbeitsplatznummer { get; set; }

        public string StatusBearbeiter { get; set; }

        public DateTime? StatusDatum { get; set; }

        public string Source { get; set; }

        public string Herkunft { get; set; }

        public short? abaFreigabeStatus { get; set; }

        public string abaFreigabeStatusShow { get; set; }


        /// <summary>
        /// WareneinsatzID together with MachineID forms the key of the underlying
        /// dalnoViaWareneinsatz row.
        /// </summary>
        public int? WareneinsatzID { get; set; }
        public string MachineID { get; set; }
        /// <summary>
        /// This forms a second key pair of the same shape as WareneinsatzID and MachineID.
        /// </summary>
        public int? WareneinsatzIdCharge { get; set; }
        public string MachineIdCharge { get; set; }


        public int? RueckmeldungID { get; set; }
        public int? AnzahlVE { get; set; }
        public string ListVE { get; set; }
        /// <summary>
        /// These are the WE-side counterparts of RueckmeldungID, AnzahlVE and ListVE.
        /// </summary>
        public int? WERueckmeldungID { get; set; }
        public int? WEAnzahlVE { get; set; }
        public string WEListVE { get; set; }

        public short? WEabaFreigabeStatus { get; set; }

        public string WEabaFreigabeStatusShow { get; set; }

        public DateTime? Verfallsdatum { get; set; }

        public DateTime? WEVerfallsdatum { get; set; }

        /// <summary>
        /// Held as a raw byte array, so two values must be compared element by element, not by
        /// reference.
        /// </summary>
        public byte[] Timestamp { get; set; }

        #endregion
    }
}
