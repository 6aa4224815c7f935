/*
 * Holds one abaPalettenEtiketten row as read by TableImportData.Get, together with its article,
 * and resolves which quantity unit Menge is expressed in. Members marked SqlIgnoreProperty are
 * computed or filled in code rather than mapped from the query. ArtikelItem has an internal setter
 * and is set by the data class after loading.
 */
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.Etikettierung.TableImport
{
    public class TableImportItem
    {
        public int ID { get; set; }
        public short Mandant { get; set; }

        public int? ProdAuftragNr { get; set; }
        public short RueckmeldungTyp { get; set; }

        public string Artikelnummer { get; set; }
        public int? AuspraegungId { get; set; }

        public int? PlatzId { get; set; }

        public string MaschinenNr { get; set; }
        public decimal? Menge { get; set; }
        public TableImportMengeMode MengeMode { get; set; }

        public ArtikelMengenart MengenArtHandelseinheitVE {get; set;}
        public ArtikelMengenart MengenArtVerbrauchereinheitVE {get; set;}

        public string Drucker { get; set; }

        [System.Obsolete("Obsolete: Use column 'VerarbeitungModus' instead", false)]
        public short? VerarbeitungMode { get; set; }
        public TableImportVerarbeitungMode VerarbeitungModus { get; set; }

        public long? Versandeinheit { get; set; }

        public string Charge { get; set; }
        public string Seriennummer { get; set; }

        /// <summary>
        /// The list is rebuilt on every access by splitting on ';'. Empty entries are kept, so
        /// "A;;B" gives "A", "", "B", while a blank value gives an empty list.
        /// </summary>
        [SqlIgnoreProperty]
        public List<string> Seriennummern
        {
            get => string.IsNullOrWhiteSpace(Seriennummer) ? new List<string>() : Seriennummer.Split(';').ToList();
        }

        public System.DateTime? Verfallsdatum { get; set; }

        public System.DateTime ErstelltAm { get; set; }
        public bool? IstImportiert { get; set; }
        public System.DateTime? ImportiertAm { get; set; }
        public string Fehler { get; set; }
        public short Status { get; set; }

        [SqlIgnoreProperty]
        public ArtikelItem ArtikelItem { get; internal set; }

        /// <summary>
        /// Handelseinheit and Verbrauchereinheit resolve to the article-specific units read by the
        /// query; the other modes map to fixed Mengenart values. Any unlisted MengeMode falls back
        /// to the Handelseinheit unit.
        /// </summary>
        public ArtikelMengenart GetMengenart()
        {
            switch (MengeMode)
            {
                case TableImportMengeMode.Handelseinheit:
                    return MengenArtHandelseinheitVE;
                case TableImportMengeMode.Verbrauchereinheit:
                    return MengenArtVerbrauchereinheitVE;
                case TableImportMengeMode.Basis:
                    return ArtikelMengenart.Basis;
                case TableImportMengeMode.Handel:
                    return ArtikelMengenart.Handel;
                case TableImportMengeMode.Verpackung:
                    return ArtikelMengenart.Verpackung;
                case TableImportMengeMode.Lager:
                    return ArtikelMengenart.Lager;
                default:
                    return MengenArtHandelseinheitVE;
            }
        }
    }
}
