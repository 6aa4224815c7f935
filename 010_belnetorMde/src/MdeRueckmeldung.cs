/*
 * Holds one row of abaMdeRueckmeldungen or its history table, plus values that are not table
 * columns. These extras are copies of the loaded times and quantities, related objects and a
 * free-form parameter bag. MdeRueckmeldungenData fills the Load copies and ArtikelItem when it
 * reads a record. Callers attach extra values with SetParameter and read them back with
 * GetParameter.
 */
using belnetor.Shared.Data;
using System;
using System.Collections.Generic;

namespace belnetor.Mde
{
    public class MdeRueckmeldung
    {
        #region Db-Fields
        public Int16 Mandant { get; set; }
        public string BatchID { get; set; }
        public string MdeBelegkennzeichen { get; set; }
        public string MachineID { get; set; }
        /// <summary>
        /// Together with Mandant, MachineID, ReferenzBelID and ReferenzBelPosID this forms the key
        /// used by every read and write. A value of 0 means no ID has been generated yet; Save
        /// assigns one in standard mode.
        /// </summary>
        public Int64 MdeRueckMeldungID { get; set; }
        public Int32 ReferenzBelID { get; set; }
        public string Artikelnummer { get; set; }
        public Int32 AuspraegungId { get; set; }
        public Int32 ReferenzBelPosID { get; set; }
        public Int32 ReferenzBelPosIdAG { get; set; }
        public string MdeErfasserStart { get; set; }
        public string MdeErfasserEnde { get; set; }
        public Int16? Typ { get; set; }
        public string Arbeitsplatznummer { get; set; }
        public string Mitarbeiternummer { get; set; }
        public bool? IstRuesten { get; set; }
        public DateTime? DatumZeitStart { get; set; }
        public DateTime? DatumZeitEnde { get; set; }
        /// <summary>
        /// The reads compute this as the DATEDIFF seconds from start to end multiplied by
        /// Leistungsgrad. It is one of the names listed in _ignoreProperties for the upsert.
        /// </summary>
        public Int32? IstZeit { get; set; }
        public DateTime? PauseStart { get; set; }
        public DateTime? PauseEnde { get; set; }
        public decimal? Menge { get; set; }
        public decimal? MengeGut { get; set; }
        public bool IstEnde { get; set; }
        public string Stillstandnummer { get; set; }
        public Int32? FARueckMeldungID { get; set; }
        public Int16? Status { get; set; }
        public string StatusBearbeiter { get; set; }
        public DateTime? StatusDatum { get; set; }
        public string MdeFehler { get; set; }
        public string MdeWarnungen { get; set; }
        public decimal? Leistungsgrad { get; set; }
        public Guid RowGuid { get; set; }
        #endregion

        #region Other Props
        /// <summary>
        /// SetDefaults fills this with DatumZeitStart as read, so it keeps the loaded value after
        /// DatumZeitStart is changed; the other Load properties work the same way.
        /// </summary>
        [SqlIgnoreProperty]
        public DateTime? DatumZeitStartLoad { get; set; }
        [SqlIgnoreProperty]
        public DateTime? DatumZeitEndeLoad { get; set; }
        [SqlIgnoreProperty]
        public decimal? MengeLoad { get; set; }
        [SqlIgnoreProperty]
        public decimal? MengeGutLoad { get; set; }
        #endregion

        #region Navigations
        [SqlIgnoreProperty]
        public ArtikelItem ArtikelItem { get; set; }
        [SqlIgnoreProperty]
        public MdeBelegart MdeBelegart { get; set; }
        #endregion

        #region Parameters
        [SqlIgnoreProperty]
        public Dictionary<string, object> Parameters { get; } = new Dictionary<string, object>();
        /// <summary>
        /// Adds the entry or overwrites an existing one with the same name. Names are
        /// case-sensitive because the dictionary uses the default comparer.
        /// </summary>
        public void SetParameter<T>(string name, T prm)
        {
            if (Parameters.ContainsKey(name))
                Parameters[name] = prm;
            else
                Parameters.Add(name, prm);
        }
        /// <summary>
        /// A missing name and a stored null both give default(T); otherwise the value is cast. A
        /// mismatched type throws: after SetParameter("n", 5), GetParameter&lt;long&gt;("n") fails
        /// because a boxed int unboxes only to int.
        /// </summary>
        public T GetParameter<T>(string name)
        {
            if (Parameters.ContainsKey(name) && Parameters[name] == null)
                return default(T);
            else if (Parameters.ContainsKey(name))
                return (T)Parameters[name];
            else
                return default(T);
        }
        #endregion

        #region Helpers
        /// <summary>
        /// E.g. MachineID "M1" and ID 42 give "MachineID:=M1; MdeRueckmeldungID:=42".
        /// </summary>
        public string ToMdeRueckMeldungIDKeyParameterString()
        {
            return string.Format("MachineID:={0}; MdeRueckmeldungID:={1}", MachineID, MdeRueckMeldungID);
        }
        #endregion
    }
}
