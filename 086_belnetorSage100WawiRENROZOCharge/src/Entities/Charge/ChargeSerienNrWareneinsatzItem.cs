/*
 * Plain data record for one serial number Wareneinsatz entry; it holds values and a ParameterBag
 * of its own and has no logic.
 */
using Renlarex.OfficeLine.Shared;
using System;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge
{
    /// <summary>
    /// Wrapper for the ChargeSerienNrWareneinsatz class in the belnetor.RVB.
    /// </summary>
    public class ChargeSerienNrWareneinsatzItem
    {
        /// <summary>
        /// Created once in the constructor and readonly, so Bag never returns null.
        /// </summary>
        private readonly ParameterBag _bag;

        /// <summary> 
        /// Default-Constructor. 
        /// </summary> 
        public ChargeSerienNrWareneinsatzItem()
        {
            _bag = new ParameterBag();
        }

        public ParameterBag Bag { get { return _bag; } }

        public int Id { get; set; }

        public short Mandant { get; set; }

        public string Artikelnummer { get; set; }

        public int AuspraegungId { get; set; }

        public string Matchcode { get; set; }

        public string Charge { get; set; }

        public string Seriennummer { get; set; }

        /// <summary>
        /// The WE-prefixed fields mirror Artikelnummer, AuspraegungId, Matchcode, Charge and
        /// Seriennummer as a second set of the same kind of values on the same record.
        /// </summary>
        public string WEArtikelnummer { get; set; }

        public int WEAuspraegungId { get; set; }

        public string WEMatchcode { get; set; }

        public string WECharge { get; set; }

        public string WESeriennummer { get; set; }

        public string Bemerkungen { get; set; }

        public DateTime? Datum { get; set; }

        public int? FaBelId { get; set; }

        public string Arbeitsplatznummer { get; set; }

        public string StatusBearbeiter { get; set; }

        public DateTime? StatusDatum { get; set; }

        public string Source { get; set; }

        public string Herkunft { get; set; }

        /// <summary>
        /// Nullable, so a record without a status keeps null rather than zero;
        /// abaFreigabeStatusShow is a separate string and is not derived from it here.
        /// </summary>
        public short? abaFreigabeStatus { get; set; }

        public string abaFreigabeStatusShow { get; set; }

        public int? WareneinsatzId { get; set; }

        public string MachineId { get; set; }

        /// <summary>
        /// WareneinsatzIdCharge and MachineIdCharge form a second pair next to WareneinsatzId and
        /// MachineId, and both ids are nullable.
        /// </summary>
        public int? WareneinsatzIdCharge { get; set; }

        public string MachineIdCharge { get; set; }

        public byte[] Timestamp { get; set; }
    }
}
