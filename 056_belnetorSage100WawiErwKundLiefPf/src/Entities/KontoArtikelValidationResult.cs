/*
 * Records the outcome of checking one entry or one document line against the account/article
 * rules, with the rule IDs found and the one selected. Both filling constructors stamp the current
 * time and user name. The line form also copies the article, variant and position data.
 */
using System.Linq;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.Entities
{
    public class KontoArtikelValidationResult
    {
        public KontoArtikelValidationResult()
        {
            // Every constructor chains here, so Bag is never null after construction.
            Bag = new ParameterBag();
        }

        public KontoArtikelValidationResult(Mandant man, int erfassungsId, Erfassungsart erfassungsart) : this()
        {
            Mandant = man.Id;
            ErfassungsId = erfassungsId;
            Erfassungsart = erfassungsart;
            StatusDatum = System.DateTime.Now;
            StatusBearbeiter = man.Benutzer.Name;
        }

        /// <summary>
        /// Takes the position key, number, article, variant handle, variant text and matchcode from
        /// the line, and reads Erfassungsart from the line instead of from a parameter.
        /// </summary>
        public KontoArtikelValidationResult(Mandant man, int erfassungsId, BelegPosition pos) : this()
        {
            Mandant = man.Id;
            ErfassungsId = erfassungsId;
            Erfassungsart = pos.Erfassungsart;
            PositionKey = pos.CollectionKey;
            Positionsnummer = pos.Positionsnummer;
            Artikelnummer = pos.Artikelnummer;
            AuspraegungId = pos.AuspraegungsHandle;
            ArtikelVariante = pos.AuspraegungText;
            ArtikelMatchcode = pos.Matchcode;
            StatusDatum = System.DateTime.Now;
            StatusBearbeiter = man.Benutzer.Name;
        }

        [SqlIgnoreProperty]
        public ParameterBag Bag { get; set; }
        public int Id { get; set; }
        public short Mandant { get; set; }
        [SqlColumnNameProperty("ErfassungsID")]
        public int ErfassungsId { get; set; }
        public Erfassungsart Erfassungsart { get; set; }
        public bool IstBeendet { get; set; }
        public string PositionKey { get; set; }
        public string Positionsnummer { get; set; }
        public string Artikelnummer { get; set; }
        [SqlColumnNameProperty("AuspraegungID")]
        public int AuspraegungId { get; set; }
        public string ArtikelVariante { get; set; }
        public string ArtikelMatchcode { get; set; }

        /// <summary>
        /// ToString reads this value as a semicolon-separated list of IDs.
        /// </summary>
        public string KontoArtikelIdText { get; set; }
        public int KontoArtikelIdSelected { get; set; }

        public System.DateTime StatusDatum { get; set; }
        public string StatusBearbeiter { get; set; }

        /// <summary>Selektivität</summary>
        public int Selektivitaet { get; set; }

        [SqlIgnoreProperty]
        public override string ToString()
        {
            // Only non-empty entries are counted and null counts as empty, so 'a;;b;' gives 2 and
            // null gives 0.
            return $"Artikel: {Artikelnummer}, ID Sel: {KontoArtikelIdSelected}, ID-Anz.: {(KontoArtikelIdText ?? string.Empty).Split(new[] { ';' }, System.StringSplitOptions.RemoveEmptyEntries).Count()}";
        }
    }
}
