/*
 * Builds an MDE target document in memory from the first level of an article's resource list.
 * GenerateSollBeleg loads the document type, the resource rows from abaMdeGetRessourcenliste and
 * the root article. It converts the requested quantity into the root's storage unit, then adds one
 * article position per resource that has an article number and a positive quantity.
 * RessourcenListItem receives the function's rows, mapped by column name.
 */
using belnetor.Data;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.MdeNext.Data
{
    public class RessourcenListItem
    {
        public short Mandant { get; set; } = default!;
        public string ArtikelnummerRoot { get; set; } = default!;
        public int AuspraegungIDRoot { get; set; }
        public string Artikelnummer { get; set; } = default!;
        public int AuspraegungID { get; set; }
        public string? Variante { get; set; }
        public string Status { get; set; } = default!;
        public string? Ressourcenummer { get; set; }
        public int AuspraegungIDRessource { get; set; }
        public string? Matchcode { get; set; }
        public string? Dimensionstext { get; set; }
        public double MengePro1Dbl { get; set; }
        public double MengePro1RootDbl { get; set; }
        public decimal Menge { get; set; }
        public decimal Umrechnungsfaktor { get; set; }
        public string? Lagermengeneinheit { get; set; }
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
        public static MdeBeleg GenerateSollBeleg(IDbConnection conn, IDbTransaction trans, short manId,
                string artikelnummer, int auspraegungId, string belegkennzeichen, decimal menge)
        {
            // A missing document type throws before any query runs.
            MdeBelegartenItem belegart = MdeBelegartenData.Get(conn, trans, manId, belegkennzeichen) ?? throw new Exception($"Belegart {belegkennzeichen} nicht gefunden");
            var sql = @"select * from dbo.abaMdeGetRessourcenliste(@manId, @artikelnummer, @auspraegungId, @maxEbene, @belegkennzeichen)";

            var ressourceList = conn.Query<RessourcenListItem>(sql, param: new {
                manId,
                artikelnummer,
                auspraegungId,
                maxEbene = 1,
                belegkennzeichen
            }, transaction: trans);

            // A MengeArt of -1 falls back to the storage quantity type, and the same rule is
            // repeated for each position.
            var mengeArt = belegart.MengeArt != -1 ? (ArtikelMengenart)(short)belegart.MengeArt : ArtikelMengenart.Lagermenge;

            var rootArtikel = ArtikelData.Get(conn, trans, manId, new string[] { artikelnummer }).FirstOrDefault()
                ?? throw new NotFoundException($"Artikelnummer: '{artikelnummer}' not found");

            // The requested menge is in the document type's unit. It is converted to the root
            // article's base unit and then to its storage unit, which is the quantity each
            // resource is scaled by.
            var mengeBasis = new MengenCalculator(rootArtikel).GetMengeBasis(menge, mengeArt, false);
            var mengeLager = new MengenCalculator(rootArtikel).GetMenge(mengeBasis, ArtikelMengenart.Lagermenge, false);

            var beleg = new MdeBeleg()
            {
                Mandant = manId,
                MdeBelID = long.Parse(DateTime.Now.ToString("yyMMddHHmmssfff")),
                MdeBelegart = belegart.Bezeichnung,
                MdeErfassungBeginn = DateTime.Now,
                MdeBelegkennzeichen = belegart.Kennzeichen,
                Belegkennzeichen = belegart.StandardBelegartKennzeichen,
                Belegart = belegart.StandardBelegartBezeichnung,
                Belegdatum = DateTime.Now,
                MdeErfasser = Environment.MachineName,
                Bearbeiter = Environment.MachineName,
                Belegjahr = (short)DateTime.Now.Year,
                MachineID = Environment.MachineName,
                IstSollBeleg = -1
            };
            beleg.UserDefinedFields = UserDefinedFieldsProvider.Get(conn, null, beleg.UserDefinedFieldsClassName);

            // MachineID is cut to at most 50 characters.
            if (beleg.MachineID.Length > 50)
                beleg.MachineID = beleg.MachineID.Substring(0, 50);

            // Rows without a resource article number are skipped.
            foreach (var item in ressourceList.Where(a => !string.IsNullOrWhiteSpace(a.Ressourcenummer)))
            {
                var pos = new MdeBelegPosition()
                {
                    Parent = beleg,
                    MdeBelPosID = beleg.Positionen.Count + 1,
                    MdeErfassungBeginn = DateTime.Now,
                    MengeArt = belegart.MengeArt != -1 ? (ArtikelMengenart)(short)belegart.MengeArt : ArtikelMengenart.Lagermenge,
                    PosType = MdePositionsType.Artikel,
                    SperrStatus = 0
                };
                pos.UserDefinedFields = UserDefinedFieldsProvider.Get(conn, null, pos.UserDefinedFieldsClassName);

                var artikel = ArtikelData.Get(conn, trans, manId, new string[] { item.Ressourcenummer }).FirstOrDefault()
                    ?? throw new KeyNotFoundException($"Artikelnummer: '{item.Ressourcenummer}' not found");

                // The resource's variant must exist on the loaded article. Otherwise
                // KeyNotFoundException is thrown and no document is returned.
                var variante = artikel.Varianten.FirstOrDefault(a => a.AuspraegungID == item.AuspraegungIDRessource)
                    ?? throw new KeyNotFoundException($"Artikelnummer: '{item.Ressourcenummer}:{item.AuspraegungIDRessource}' not found");

                pos.SetArtikel(artikel, variante, pos.MengeArt ?? default);

                // If the resource has no storage place row, neither place is set on the position,
                // and its quantity is still added.
                var lp = LagerplatzData.Get(conn, trans, manId, item.PlatzID);
                if (lp != null)
                {
                    pos.SetLagerplatz(lp);
                    pos.SetHerkunftLagerplatz(lp);
                }

                // Scales the root storage quantity by the resource's quantity per unit divided by
                // its conversion factor, where a factor of 0 counts as 1. Example: mengeLager 10,
                // Menge 3 and Umrechnungsfaktor 2 give 10 * 3 / 2 = 15.
                var mengeVK = mengeLager * (item.Menge / (item.Umrechnungsfaktor != 0 ? item.Umrechnungsfaktor : decimal.One));

                // The scaled value is read as a storage quantity of the resource article and
                // converted to its base unit.
                var posMenge = pos.MengenCalculator.GetMengeBasis(mengeVK, ArtikelMengenart.Lagermenge, true);

                // Only a positive base quantity adds the position, together with one reference
                // that carries the same position ID. A zero or negative result drops the position.
                if (posMenge > 0)
                {
                    var posMengeItem = new MengePosition() { MengeBasis = posMenge };
                    var ref1 = new MdeBelegPositionReferenz() { Parent = pos, MdeBelPosID = pos.MdeBelPosID, };
                    pos.Referenzen.Add(ref1);

                    pos.SetMenge(posMengeItem);

                    beleg.Positionen.Add(pos);
                }
            }

            return beleg;
        }
    }
}
