/*
 * Reads the ELBELORBuchungsmatrix rows for a debit and credit account pair into Buchungsmatrix
 * objects. BuchungsmatrixData.Get extends the SQL text step by step with filters on OpEingabe,
 * OpVzt, Saldovortrag and Summenvortrag, chosen by the period's fixed account 21 and by the
 * attribute flags. It then runs the query on the Mandant's main device.
 */
using belnetor.Sage100.Integration.Data;
using System.Collections.Generic;
using Renlarex.OfficeLine.Engine;
using Renlarex.Core.Tools;
namespace belnetor.Sage100.Konditionen.Pelriro {
    internal class Buchungsmatrix {

        public string SollKto { get; set; }
        public string SollArt { get; set; }
        public string HabenKto { get; set; }
        public string HabenArt { get; set; }
        public short OpEingabe { get; set; }
        public bool OpVzt { get; set; }
        public bool Saldovortrag { get; set; }
        public bool Summenvortrag { get; set; }
        public short? Steuerauswahl { get; set; }
        public string Steuervorschlag { get; set; }
        public int? Anlagenbuchungen { get; set; }
        public string Beschreibung { get; set; }
        public int? Benutzermeldung { get; set; }
        public string Buchungstext { get; set; }


    }
    static class BuchungsmatrixData {

        public static IEnumerable<Buchungsmatrix> Get(Mandant man, Konto ktoSoll, Konto ktoHaben, int attribute, int periode, bool auszifferung = false) {

            string query = "SELECT * FROM ELBELORBuchungsmatrix WHERE SollKto=@sollKto and SollArt=@sollArt and HabenKto=@habenKto and HabenArt=@habenArt";
          


            // Skipped if either account is fixed account 21; otherwise it keeps OpEingabe 2, or
            // OpEingabe 1 with a Saldovortrag or Summenvortrag of -1, and with auszifferung also
            // OpEingabe 1 with OpVzt -1.
            if (ktoSoll.Kontonummer != man.FestkontenManager.GetFestkonto(21, periode, 0).Kontonummer && ktoHaben.Kontonummer != man.FestkontenManager.GetFestkonto(21, periode, 0).Kontonummer) {
                query += " and (OpEingabe = 2 OR (OpEingabe=1 AND (Saldovortrag=-1 OR Summenvortrag=-1))";
                if (auszifferung) query += " OR (OpEingabe=1 AND OpVzt=-1) ";
                query += ")";
            }


            if (BitOperations.IsTrue(attribute, 1)) {
                // If flags 16 and 32 both test true, 16 wins because it is checked first.
                if (BitOperations.IsTrue(attribute, 16))
                    query += " and OpEingabe=1";
                else if (BitOperations.IsTrue(attribute, 32))
                    query += " and OpEingabe=2";

                if (BitOperations.IsTrue(attribute, 2048))
                    query += " and Saldovortrag <> 0";
                else
                    query += " and Saldovortrag = 0";
            }

            query += " ORDER BY OpVzt ASC, Saldovortrag ASC";


            // Rows are matched on each account's Preset and Art, passed as parameters rather than
            // spliced into the SQL.
            return man.MainDevice.Query<Buchungsmatrix>(query, new { sollKto = ktoSoll.Preset, sollArt = ktoSoll.Art, habenKto = ktoHaben.Preset, habenArt = ktoHaben.Art });
        }


    }


}
