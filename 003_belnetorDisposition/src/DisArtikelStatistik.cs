/*
 * Holds one row of computed per-article, per-location figures: the key of Mandant, Artikelnummer,
 * AuspraegungID and Standort, followed by nullable numeric, date and class values and fifty-two
 * weekly factors. DisArtikelStatistikData.Get fills an instance by selecting all columns of
 * abaDisArtikelStatistik filtered on exactly those four key properties, and SyncProConfig clears
 * several of the contract-related columns in bulk. The class contains no logic; every value
 * arrives and leaves through its public setters and getters.
 */
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using NLog;
using System;

namespace belnetor.Disposition
{
    public class DisArtikelStatistik
    {
        /// <summary>
        /// The first four properties form the lookup key used by DisArtikelStatistikData.Get.
        /// Standort is part of that key, so one article variant can have a separate row per
        /// location.
        /// </summary>
        public short Mandant { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public string Standort { get; set; }
        /// <summary>
        /// Apart from the key, every property is nullable: strings by nature, the rest as int?,
        /// decimal? or DateTime?. A NULL column therefore stays distinguishable from a computed 0
        /// or a default date.
        /// </summary>
        public string StatistikArtikelnummer { get; set; }
        public int? StatistikAuspraegungId { get; set; }
        public decimal? StatistikFaktor { get; set; }
        public DateTime? ReichweiteDatum { get; set; }
        public int? Reichweite { get; set; }
        public DateTime? ReichweiteDatumBisSicherheitsMenge { get; set; }
        public int? ReichweiteBisSicherheitsMenge { get; set; }
        /// <summary>
        /// ReichweiteRavMengeOffenDatum, RahmenvertragBeginn, RahmenvertragEnde and the three
        /// RavMengeOffen properties are among the columns SyncProConfig sets to NULL for a whole
        /// Mandant, so after that call they read as null here.
        /// </summary>
        public DateTime? ReichweiteRavMengeOffenDatum { get; set; }
        public DateTime? RahmenvertragBeginn { get; set; }
        public DateTime? RahmenvertragEnde { get; set; }
        public decimal? UnterdeckungRWDatum { get; set; }
        public decimal? PlanOffenVergangenheit { get; set; }
        public decimal? Standardabweichung { get; set; }
        public decimal? VKproTagAvg { get; set; }
        public decimal? VKproWocheAvg { get; set; }
        public decimal? VKproTagAvgVorJahr { get; set; }
        public decimal? Trend { get; set; }
        public decimal? VKProTagAvgNormiert { get; set; }
        public decimal? VKProTagAvgNormiertGewichtet { get; set; }
        public decimal? VerbrauchProTagAvg { get; set; }
        public decimal? VerbrauchProWocheAvg { get; set; }
        public decimal? Sicherheitsbestand { get; set; }
        public decimal? SicherheitsbestandFaktorBenutzer { get; set; }
        public decimal? SicherheitsbestandFaktorAuto { get; set; }
        public decimal? SicherheitsMenge { get; set; }
        public decimal? Mindestbestand { get; set; }
        public decimal? JahresSummeVK { get; set; }
        public decimal? JahresSummeLager { get; set; }
        /// <summary>
        /// The class values are kept as free strings; nothing in this class limits them to
        /// particular letters.
        /// </summary>
        public string ABCKlasseEK { get; set; }
        public string ABCKlasseVK { get; set; }
        public string ABCKlasseVKRessource { get; set; }
        public string XYZKlasse { get; set; }
        public decimal? Wachstumsfaktor { get; set; }
        public string LieferwochenTag { get; set; }
        public int? PpsPrioritaet { get; set; }
        public int? Prioritaet { get; set; }
        public DateTime? WiederVerfuegbarDatum { get; set; }
        public decimal? Bestellmenge { get; set; }
        public int? Bestellzeitpunkt { get; set; }
        public decimal? Bestand { get; set; }
        public decimal? PrognoseBisDatum { get; set; }
        public decimal? ZugangBisDatum { get; set; }
        public decimal? AbgangBisDatum { get; set; }
        public decimal? ZugangGesamt { get; set; }
        public decimal? AbgangGesamt { get; set; }
        public decimal? BedarfBisDatum { get; set; }
        /// <summary>
        /// AnzahlPreise and AnzahlLieferanten are nullable ints, so a count that was never loaded
        /// reads as null, not 0.
        /// </summary>
        public int? AnzahlPreise { get; set; }
        public int? AnzahlLieferanten { get; set; }
        public string Hauptlieferant { get; set; }
        public string EAN { get; set; }
        public decimal? MEKBasisME { get; set; }
        public decimal? KEKBasisME { get; set; }
        public decimal? LEKBasisME { get; set; }
        /// <summary>
        /// Same group as ReichweiteRavMengeOffenDatum: SyncProConfig clears these together unless
        /// the synchronisation bit is set.
        /// </summary>
        public decimal? RavMengeOffen { get; set; }
        public decimal? RavMengeOffenVorWiederVerfuegbar { get; set; }
        public decimal? RavMengeOffenGesamt { get; set; }
        public decimal? Abverkaufsanteil { get; set; }
        public DateTime? BisDatum { get; set; }
        /// <summary>
        /// These are fifty-two separate properties, KW01 through KW52, rather than a collection.
        /// Code that picks a factor by week number has to map the number to the matching property
        /// name, and no property is numbered above 52.
        /// </summary>
        public decimal? SaisonfaktorKW01 { get; set; }
        public decimal? SaisonfaktorKW02 { get; set; }
        public decimal? SaisonfaktorKW03 { get; set; }
        public decimal? SaisonfaktorKW04 { get; set; }
        public decimal? SaisonfaktorKW05 { get; set; }
        public decimal? SaisonfaktorKW06 { get; set; }
        public decimal? SaisonfaktorKW07 { get; set; }
        public decimal? SaisonfaktorKW08 { get; set; }
        public decimal? SaisonfaktorKW09 { get; set; }
        public decimal? SaisonfaktorKW10 { get; set; }
        public decimal? SaisonfaktorKW11 { get; set; }
        public decimal? SaisonfaktorKW12 { get; set; }
        public decimal? SaisonfaktorKW13 { get; set; }
        public decimal? SaisonfaktorKW14 { get; set; }
        public decimal? SaisonfaktorKW15 { get; set; }
        public decimal? SaisonfaktorKW16 { get; set; }
        public decimal? SaisonfaktorKW17 { get; set; }
        public decimal? SaisonfaktorKW18 { get; set; }
        public decimal? SaisonfaktorKW19 { get; set; }
        public decimal? SaisonfaktorKW20 { get; set; }
        public decimal? SaisonfaktorKW21 { get; set; }
        public decimal? SaisonfaktorKW22 { get; set; }
        public decimal? SaisonfaktorKW23 { get; set; }
        public decimal? SaisonfaktorKW24 { get; set; }
        public decimal? SaisonfaktorKW25 { get; set; }
        public decimal? SaisonfaktorKW26 { get; set; }
        public decimal? SaisonfaktorKW27 { get; set; }
        public decimal? SaisonfaktorKW28 { get; set; }
        public decimal? SaisonfaktorKW29 { get; set; }
        public decimal? SaisonfaktorKW30 { get; set; }
        public decimal? SaisonfaktorKW31 { get; set; }
        public decimal? SaisonfaktorKW32 { get; set; }
        public decimal? SaisonfaktorKW33 { get; set; }
        public decimal? SaisonfaktorKW34 { get; set; }
        public decimal? SaisonfaktorKW35 { get; set; }
        public decimal? SaisonfaktorKW36 { get; set; }
        public decimal? SaisonfaktorKW37 { get; set; }
        public decimal? SaisonfaktorKW38 { get; set; }
        public decimal? SaisonfaktorKW39 { get; set; }
        public decimal? SaisonfaktorKW40 { get; set; }
        public decimal? SaisonfaktorKW41 { get; set; }
        public decimal? SaisonfaktorKW42 { get; set; }
        public decimal? SaisonfaktorKW43 { get; set; }
        public decimal? SaisonfaktorKW44 { get; set; }
        public decimal? SaisonfaktorKW45 { get; set; }
        public decimal? SaisonfaktorKW46 { get; set; }
        public decimal? SaisonfaktorKW47 { get; set; }
        public decimal? SaisonfaktorKW48 { get; set; }
        public decimal? SaisonfaktorKW49 { get; set; }
        public decimal? SaisonfaktorKW50 { get; set; }
        public decimal? SaisonfaktorKW51 { get; set; }
        public decimal? SaisonfaktorKW52 { get; set; }
        /// <summary>
        /// DisArtikel also has a property with this name and type, so the article and its statistic
        /// row can each carry this date.
        /// </summary>
        public DateTime? RahmenvertragBeginnFixtermin { get; set; }
    }
}
