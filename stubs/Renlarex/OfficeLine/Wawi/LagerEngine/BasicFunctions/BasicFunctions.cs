// Stand-in for the Renlarex host: helpers of the stock engine (Renlarex.OfficeLine.Wawi.LagerEngine.BasicFunctions.BasicFunctions).
// A namespace holding a standard module of the same name, as the callers use it: VB files import the namespace next to
// Renlarex.OfficeLine.Pps.Tool (whose BasicFunctions they mean) and name the members as
// Renlarex.OfficeLine.Wawi.LagerEngine.BasicFunctions.CopyValuesLagerPosition (module members); C# imports the namespace.
using System;
using Microsoft.VisualBasic.CompilerServices;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Wawi.LagerEngine.BasicFunctions
{
    [StandardModule]
    public static class BasicFunctions
    {
        /// <summary>Appends a copy of every stock place line of <paramref name="source"/> to <paramref name="target"/>.</summary>
        public static void CopyValuesCollectionLagerplatz(LagerPositionCollection source, LagerPositionCollection target)
        {
            foreach (var l in source)
            {
                var copy = new LagerPosition();
                CopyValuesLagerPosition(l, copy);
                target.Add(copy);
            }
        }

        /// <summary>Copies bin, quantities, text, batches and serial numbers (as new entries) from one position to another.</summary>
        public static void CopyValuesLagerPosition(LagerPosition source, LagerPosition target)
        {
            target.PlatzHandle = source.PlatzHandle;
            target.Kurzbezeichnung = source.Kurzbezeichnung;
            target.Menge = source.Menge;
            target.MengeBasis = source.MengeBasis;
            target.Text = source.Text;
            target.ChargenCollection = new ChargenEintragCollection();
            if (source.ChargenCollection != null) foreach (var c in source.ChargenCollection) target.ChargenCollection.Add(c.Clone());
            target.SeriennummernEintraege = new SeriennummernEintragCollection();
            if (source.SeriennummernEintraege != null) foreach (var s in source.SeriennummernEintraege) target.SeriennummernEintraege.Add(s.Clone());
        }
    
        /// <summary>The stock of the article on the bin (ELBELORLagerplatzbestaende, all batches).</summary>
        public static decimal GetArtikelLagerplatzBestand(Mandant mandant, string artikelnummer, int auspraegungId, int platzHandle)
            => mandant.MainDevice.Lookup.Sum("Bestand", "ELBELORLagerplatzbestaende", "Mandant = " + mandant.Id + " AND Artikelnummer = "
                                             + Renlarex.Core.Tools.SqlStrings.ToSqlString(artikelnummer) + " AND AuspraegungID = " + auspraegungId + " AND PlatzID = " + platzHandle);

        /// <summary>Dates the central stock movement log of a job. The stand-in keeps no movement log besides the
        /// bookings themselves (ELBELORLagerplatzbuchungen), so there is nothing to date.</summary>
        public static void UpdateDatumLagerBewegungsProtokoll(Mandant mandant, int jobHandle, DateTime datum)
        {
        }
    }
}
