// Stand-in for the Renlarex host: functions of the stock engine (Renlarex.OfficeLine.Wawi.LagerEngine.BasicFunctions.BasicFunctions).
// A VB module (StandardModule): VB code reaches its members through the namespace as well
// (Renlarex.OfficeLine.Wawi.LagerEngine.BasicFunctions.CopyValuesLagerPosition, as 011 calls it).
using System;
using Microsoft.VisualBasic.CompilerServices;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Wawi.LagerEngine.BasicFunctions
{
    [StandardModule]
    public static class BasicFunctions
    {
        /// <summary>Dates the central stock movement log of a job. The stand-in keeps no movement log besides the
        /// bookings themselves (ELBELORLagerplatzbuchungen), so there is nothing to date.</summary>
        public static void UpdateDatumLagerBewegungsProtokoll(Mandant mandant, int jobHandle, DateTime datum)
        {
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
    }
}
