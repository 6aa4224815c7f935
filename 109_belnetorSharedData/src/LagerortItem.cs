/*
 * A settable data record for one storage location: its flags, dimension and place counts, storage
 * and retrieval rules with priorities, and a list of its places. It derives from
 * UserDefinedFieldEntityBase and names its user-defined-field class through an override.
 */
using System.Collections.Generic;

namespace belnetor.Shared.Data
{
    public class LagerortItem : UserDefinedFieldEntityBase
    {
        /// <summary>
        /// Fixed class name "Lager" for this entity's user-defined fields; LagerplatzItem uses
        /// "Lagerplatz" instead.
        /// </summary>
        public override string UserDefinedFieldsClassName => "Lager";

        public string Lagerkennung { get; set; }
        public short Mandant { get; set; }
        public string Bezeichnung { get; set; }
        public bool IstSperrlager { get; set; }
        public string Lagertechnik { get; set; }
        public bool IstDispoLager { get; set; }
        public bool IstFremdlager { get; set; }
        public bool IstKommissionslager { get; set; }
        /// <summary>
        /// The three dimension counts and the place count are nullable, so a missing value stays
        /// distinct from zero.
        /// </summary>
        public int? AnzahlDimension1 { get; set; }
        public int? AnzahlDimension2 { get; set; }
        public int? AnzahlDimension3 { get; set; }
        public int? AnzahlLagerplaetze { get; set; }
        public bool IstWELager { get; set; }
        public bool IstHauptWELager { get; set; }
        public bool IstWALager { get; set; }
        public bool IstHauptWALager { get; set; }
        public string WarenflussKZ { get; set; }
        public bool MitArtikelzuordnung { get; set; }
        public string Einlagerungsregel { get; set; }
        public short? Einlagerungsprioritaet { get; set; }
        public string Auslagerungsregel { get; set; }
        public short? Auslagerungsprioritaet { get; set; }
        public bool IstPlatzverwaltet { get; set; }
        public string Memo { get; set; }
        public bool Aktiv { get; set; }

        /// <summary>
        /// Starts as an empty list, so reading it before places are added yields no items rather
        /// than null. Its LagerplatzItem entries carry the same Lagerkennung and Mandant properties
        /// as this class.
        /// </summary>
        [SqlIgnoreProperty]
        public List<LagerplatzItem> Lagerplaetze { get; set; } = new List<LagerplatzItem>();
    }
}
