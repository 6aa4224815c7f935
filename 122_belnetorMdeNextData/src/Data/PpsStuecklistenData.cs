/*
 * Builds an in-memory target document (IstSollBeleg -1) from an article's resource list, and does
 * not write it to the database. GenerateSollBeleg first looks up the MDE document type by
 * Kennzeichen and Mandant, and throws if there is none. It then reads one level of the resource
 * list through abaMdeGetRessourcenliste into RessourcenListItem rows. The requested quantity is
 * turned into a base quantity and then into Umrechnen units. Each row's resource becomes one
 * Artikel position whose quantity is that parent quantity scaled by the row's Menge divided by its
 * Umrechnungsfaktor.
 */
using belnetor.Extensions;
using belnetor.Extensions.Data;
using belnetor.Extensions.Data.FromSage;
using belnetor.Mde.Next.Data.Data;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.Mde.Next.Data.Data
{
    /// <summary>
    /// Row shape for the resource-list query. Dapper fills it by matching result column names to
    /// property names, so renaming a property breaks the mapping. Only Ressourcenummer,
    /// AuspraegungIDRessource, Menge and Umrechnungsfaktor are read in this file.
    /// </summary>
    public class RessourcenListItem
    {
        //mandant, artikelnummerRoot, auspraegungIDRoot, artikelnummer, auspraegungID, variante, status, artikelnummerRessource, auspraegungIDRessource, matchcode, dimensionstext, menge, umrechnungsfaktor, lagermengeneinheit, mengeNKS, platzID
        public short Mandant { get; set; }
        public string ArtikelnummerRoot { get; set; }
        public int AuspraegungIDRoot { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public string Variante { get; set; }
        public string Status { get; set; }
        public string Ressourcenummer { get; set; }
        public int AuspraegungIDRessource { get; set; }
        public string Matchcode { get; set; }
        public string Dimensionstext { get; set; }
        public double MengePro1Dbl { get; set; }
        public double MengePro1RootDbl { get; set; }
        public decimal Menge { get; set; }
        public decimal Umrechnungsfaktor { get; set; }
        public string Lagermengeneinheit { get; set; }
        public short MengeNKS { get; set; }
        public int PlatzID { get; set; }
        public int BelPosID { get; set; }
        public short IstFertigungsartikelPos { get; set; }
        public short IstUnterbaugruppePos { get; set; }
        public short USER_IstPackstueck { get; set; }
        public short MdeStuecklistenModusRL { get; set; }
    }

    public static class PpsStuecklistenData
    {

        /// <summary>
        /// The menge argument is taken in the unit given by the document type's MengeArt. Rows
        /// whose resource article is missing, or whose base quantity comes out zero or negative,
        /// give no position, so the result can have fewer positions than the list has rows, or
        /// none.
        /// </summary>
        public static MdeBeleg GenerateSollBeleg(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, int auspraegungId, string belegkennzeichen, decimal menge)
        {

            if (MdeBelegartenData.Get(conn, trans, new Dictionary<string, object> {
                { "Kennzeichen", belegkennzeichen },
                { "Mandant", manId}
            }).FirstOrDefault() is MdeBelegartenItem belegart)
            {

                var query = "select * from dbo.abaMdeGetRessourcenliste(@manId, @artikelnummer, @auspraegungId, @maxEbene, @belegkennzeichen)";

                // Dapper's Query buffers all rows by default, which lets the loop below run
                // further queries on the same connection and transaction while walking the result.
                var stueckliste = conn.Query<RessourcenListItem>(query, new { manId, artikelnummer, auspraegungId, maxEbene = 1, belegkennzeichen }, trans);

                var mengeart = (ArtikelMengenart)belegart.MengeArt;
                // A MengeArt of -1 is read as Umrechnen, and the position initializer applies the
                // same rule.
                if (belegart.MengeArt == -1) mengeart = ArtikelMengenart.Umrechnen;

                var artikel = ArtikelData.Get(conn, trans, manId, new[] { artikelnummer }).FirstOrDefault();            
                var menge1 = new MengenCalculator(artikel).GetMengeBasis(menge, mengeart);

                // menge1om is the parent quantity in Umrechnen units, and every position quantity
                // below is scaled from it.
                var menge1om = new MengenCalculator(artikel).GetMenge(menge1, ArtikelMengenart.Umrechnen);

                var beleg = new MdeBeleg
                {
                    Mandant = manId,
                    MdeBelID = long.Parse(DateTime.Now.ToString("yyMMddHHmmssfff")),
                    MdeBelegart = belegart.Bezeichnung,
                    MdeErfassungBeginn = DateTime.Now.StripMilliseconds(),
                    MdeBelegkennzeichen = belegart.Kennzeichen,
                    Belegkennzeichen = belegart.StandardBelegartKennzeichen,
                    Belegart = belegart.StandardBelegartBezeichnung,
                    Belegdatum = DateTime.Now.StripMilliseconds(),
                    MdeErfasser = Environment.MachineName,
                    Bearbeiter = Environment.MachineName,
                    Belegjahr = (short)DateTime.Now.Year,
                    MachineID = Environment.MachineName,
                    IstSollBeleg = -1
                };

                beleg.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(conn, null, beleg.UserDefinedFieldsClassName);

                // Only MachineID is cut to 50 characters. MdeErfasser and Bearbeiter keep the full
                // machine name.
                if (beleg.MachineID.Length > 50)
                {
                    beleg.MachineID = beleg.MachineID.Substring(0, 50);
                }

                foreach (var item in stueckliste)
                {

                    var belpos = new MdeBelegPosition
                    {
                        Parent = beleg,
                        MdeErfassungBeginn = DateTime.Now.StripMilliseconds(),
                        MengeArt = belegart.MengeArt == -1 ? ArtikelMengenart.Umrechnen : (ArtikelMengenart)belegart.MengeArt,
                        PosType = MdePositionsType.Artikel,
                        SperrStatus = 0
                    };

                    belpos.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(conn, null, belpos.UserDefinedFieldsClassName);


                    // One article lookup runs per list row. A resource number with no article
                    // skips the row without an error.
                    var ressource = ArtikelData.Get(conn, trans, manId, new[] { item.Ressourcenummer }).FirstOrDefault();
                    if (ressource == null)
                        continue;

                    // List.Find returns null when no variant has the row's AuspraegungIDRessource,
                    // and that null is passed on to SetArtikel.
                    belpos.SetArtikel(ressource, ressource.Varianten.Find(a => a.AuspraegungID == item.AuspraegungIDRessource), belpos.MengeArt.Value);

                    // A zero Umrechnungsfaktor is treated as 1, so decimal division never throws.
                    // For example, with menge1om 10, Menge 6 and factor 2 the result is 10 × 3 =
                    // 30, and with factor 0 it is 10 × 6 = 60.
                    var mengeOrigin = menge1om * (item.Menge / (item.Umrechnungsfaktor != 0 ? item.Umrechnungsfaktor : 1));

                    var mengeBasis = belpos.MengenCalculator.GetMengeBasis(mengeOrigin, ArtikelMengenart.Umrechnen, true);
                    // The check runs before any reference or quantity is attached, so a skipped
                    // row leaves nothing on the document.
                    if (mengeBasis <= 0)
                        continue;

                    var mengePosition = new MengePosition()
                    {
                        MengeBasis = mengeBasis
                    };

                    // Each kept position gets exactly one empty reference, linked back to the
                    // position through Parent.
                    var referenz = new MdeBelegPositionReferenz { Parent = belpos };
                    belpos.Referenzen.Add(referenz);

                    belpos.SetMenge(mengePosition);

                    beleg.Positionen.Add(belpos);
                }

                return beleg;
            }

            // Reached only when no document type matches the Kennzeichen and Mandant.
            throw new Exception($"Belegart {belegkennzeichen} nicht gefunden");
        }
    }
}
