// Stand-in for the Renlarex host: production helper functions, resource cost rates, target quantities, rounding and
// copies of stock positions (Renlarex.OfficeLine.Pps.Tool.BasicFunctions).
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.LagerEngine;

namespace Renlarex.OfficeLine.Pps.Tool
{
    public static class BasicFunctions
    {
        /// <summary>The cost rate per hour of a resource: cost types 1-3 (labour) from the worker
        /// (ELBELORMitarbeiter.KostensatzRuesten/KostensatzBetrieb), 4 and 5 from the work place
        /// (ELBELORPpsArbeitsplaetze.KostensatzRuesten/KostensatzBetrieb); types 2 and 4 are setup.</summary>
        public static decimal RessourceEinzelPreis(Mandant mandant, short wartezustand, string ressourceNummer, short kostenart, int variante = 0)
        {
            var ruesten = kostenart == 2 || kostenart == 4;
            var table = kostenart >= 4 ? "ELBELORPpsArbeitsplaetze" : "ELBELORMitarbeiter";
            var key = kostenart >= 4 ? "Arbeitsplatznummer" : "Nummer";
            return mandant.MainDevice.Lookup.GetDecimal(ruesten ? "KostensatzRuesten" : "KostensatzBetrieb", table,
                "Mandant = " + mandant.Id + " AND " + key + " = " + SqlStrings.ToSqlString(ressourceNummer), 0m);
        }

        public static decimal RessourceGesamtPreis(decimal stunden, decimal einzelpreis) => stunden * einzelpreis;

        /// <summary>The target quantity of a position for <paramref name="menge"/> produced units: the quantity per
        /// unit times the units divided by the conversion factor; a one-time quantity is taken once.</summary>
        public static decimal Sollmenge(decimal mengeProEinheit, decimal menge, decimal umrechnungsfaktor, bool istEinmalmenge)
            => istEinmalmenge ? mengeProEinheit : mengeProEinheit * menge / UmrechnungsfaktorKonvertieren(umrechnungsfaktor);

        /// <summary>Rounded to the decimals; mode 1 rounds up, 2 down, else commercially.</summary>
        public static decimal RoundFix(decimal value, short nachkommastellen, short modus) => Mathematic.Round(value, nachkommastellen, modus);
        public static decimal RoundFix(decimal value, short nachkommastellen) => RoundFix(value, nachkommastellen, 0);
        public static decimal Sollmenge(decimal mengeProEinheit, decimal menge, decimal umrechnungsfaktor) => Sollmenge(mengeProEinheit, menge, umrechnungsfaktor, false);

        public static bool CBool2(object value) => ConversionHelper.ToBoolean(value);

        /// <summary>A conversion factor of 0 counts as 1.</summary>
        public static decimal UmrechnungsfaktorKonvertieren(decimal faktor) => faktor == 0 ? 1 : faktor;

        /// <summary>The stock positions ordered by bin (short name, then bin id), keyed by short name.</summary>
        public static LagerPositionCollection ErstelleLagerplatzSortierung(LagerPositionCollection positionen)
        {
            var sorted = new LagerPositionCollection();
            if (positionen == null) return sorted;
            foreach (var p in positionen.OrderBy(p => p.Kurzbezeichnung, StringComparer.OrdinalIgnoreCase).ThenBy(p => p.PlatzHandle))
                sorted.Add(p, sorted.Contains(p.Kurzbezeichnung) ? null : p.Kurzbezeichnung);
            return sorted;
        }

        /// <summary>Copies quantity, batches and serial numbers of each source bin to the target position of the same bin.</summary>
        public static void CopyValuesCollectionLagerplatz(LagerPositionCollection ziel, LagerPositionCollection quelle)
        {
            if (ziel == null || quelle == null) return;
            foreach (var q in quelle)
                foreach (var z in ziel.Where(z => z.PlatzHandle == q.PlatzHandle))
                {
                    z.Menge = q.Menge;
                    z.MengeBasis = q.MengeBasis;
                    z.Bestand = q.Bestand;
                    CopyCollectionChargen(q.ChargenCollection, z.ChargenCollection);
                    CopyCollectionSerienNummer(q.SeriennummernEintraege, z.SeriennummernEintraege);
                }
        }

        public static void CopyCollectionSerienNummer(SeriennummernEintragCollection quelle, SeriennummernEintragCollection ziel)
        {
            if (quelle == null || ziel == null || ReferenceEquals(quelle, ziel)) return;
            ziel.Clear();
            foreach (var s in quelle) ziel.Add(new SeriennummernEintrag { Seriennummer = s.Seriennummer });
        }

        public static void CopyCollectionChargen(ChargenEintragCollection quelle, ChargenEintragCollection ziel)
        {
            if (quelle == null || ziel == null || ReferenceEquals(quelle, ziel)) return;
            ziel.Clear();
            foreach (var c in quelle) ziel.Add(new ChargenEintrag { Charge = c.Charge, Menge = c.Menge, BestandsHandle = c.BestandsHandle });
        }
    }
}
