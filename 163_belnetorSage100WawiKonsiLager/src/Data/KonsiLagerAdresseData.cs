// Own data access of the Konsilager module: consignment settings per address (abaKonsiLagerAdresse), written from its callers.
using System.Linq;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.KonsiLager.Entity;
using belnetor.Sage100.Wawi.KonsiLager.Helper;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;

namespace belnetor.Sage100.Wawi.KonsiLager.Data
{
    /// <summary>
    /// Reads a document's consignment settings from abaKonsiLagerAdresse. IsHandlePaletten and the
    /// helper functions build on Get, so each of their calls runs the query again.
    /// </summary>
    public static class KonsiLagerAdresseData
    {
        /// <summary>Consignment settings for the document's account and document type (a row without Belegart applies to all).</summary>
        public static KonsiLagerAdresseItem Get(Mandant man, Beleg beleg)
        {
            if (beleg == null) return null;
            // Rows for this document type and rows with a null Belegart both match. FirstOrDefault
            // keeps the first row in descending Belegart order, which puts the null row after a
            // specific one where nulls sort lowest.
            var row = man.MainDevice.Query<Row>(
                "select KonsiLagerplatzId, LagerBewegungsart, LagerUmbRichtung, Buchungsgrundlage, HandlePaletten from abaKonsiLagerAdresse " +
                "where Mandant = @man and Konto = @konto and (Belegart = @belegart or Belegart is null) order by Belegart desc",
                new { man = man.Id, konto = beleg.A0Konto, belegart = beleg.Kennzeichen }).FirstOrDefault();
            // No matching row, like a null document, yields null, and the callers read that as no
            // Konsi settings.
            if (row == null) return null;
            // A missing storage place becomes 0. HandlePaletten is true for any non-zero value.
            // The two int columns are cast as they stand to the nullable enums.
            return new KonsiLagerAdresseItem
            {
                KonsiLagerplatzId = row.KonsiLagerplatzId ?? 0,
                LagerBewegungsart = row.LagerBewegungsart,
                LagerUmbRichtung = (KonsiLagerKonstanten.ModesUmbuchungsrichtungKonsi?)row.LagerUmbRichtung,
                Buchungsgrundlage = (KonsiLagerKonstanten.ModesBelegGrundlageLagerbuchungKonsi?)row.Buchungsgrundlage,
                HandlePaletten = (row.HandlePaletten ?? 0) != 0,
            };
        }

        public static bool IsHandlePaletten(Mandant man, Beleg beleg) => Get(man, beleg)?.HandlePaletten ?? false;

        /// <summary>
        /// Holds the shape of the query's columns. Its nullable members hold null columns until Get
        /// converts them.
        /// </summary>
        private class Row
        {
            public int? KonsiLagerplatzId { get; set; }
            public string LagerBewegungsart { get; set; }
            public int? LagerUmbRichtung { get; set; }
            public int? Buchungsgrundlage { get; set; }
            public int? HandlePaletten { get; set; }
        }
    }
}
