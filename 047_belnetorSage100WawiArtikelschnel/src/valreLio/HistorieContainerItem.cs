/*
 * Header of the history form with its session, recipient, target document types, filters and sort
 * column, plus the positions filled by HistorieContainerHelper.Merge. The filter and sort fields
 * have the same shape as the parameters of the filtered HistorieData.Get.
 */
using System;
using System.Collections.Generic;

namespace belnetor.Artikelschnellerfassung.valreLio
{
    /// <summary>The history form's header as the data service exchanges it: session, mode, recipient, filters and the positions.</summary>
    public class HistorieContainerItem
    {
        public string KeyValue { get; set; }
        public string UuidValue { get; set; }
        public string VersionStamp { get; set; }
        public short Mandant { get; set; }
        public int ConnID { get; set; }
        public short HistorieModus { get; set; }
        public string A0Empfaenger { get; set; }
        public DateTime Liefertermin { get; set; }
        public string ZielBelegartEK { get; set; }
        public string ZielBelegartVK { get; set; }
        public bool IstDirty { get; set; }
        public int Anzahl { get; set; }
        /// <summary>
        /// A column name of the history rows; the filtered Get falls back to ID for other values.
        /// </summary>
        public string Sortierung { get; set; }
        public string FilterArtikelnummer { get; set; }
        public string FilterArtikelMatchcode { get; set; }
        /// <summary>
        /// Null means no date filter in the filtered Get.
        /// </summary>
        public DateTime? FilterBelegdatum { get; set; }
        /// <summary>
        /// Read-only and created empty; Merge appends to it.
        /// </summary>
        public List<HistoriePosContainerItem> HistoriePositionenContainer { get; } = new List<HistoriePosContainerItem>();
    }
}
