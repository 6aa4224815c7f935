// Stand-in for the Renlarex host: the stock data of the stock assistant (Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine):
// the places of origin and target, the places with quantities, the places assigned for withdrawal and the batches and
// serial numbers withdrawn or added per place.
using Renlarex.OfficeLine.Wawi.LagerEngine;

namespace Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine
{
    public class LagerassistentLagerData
    {
        public int LagerplatzHerkunftHandle { get; set; }
        public int LagerplatzZielHandle { get; set; }
        public LagerPositionCollection Lagerplaetze { get; } = new LagerPositionCollection();
        public LagerPositionCollection LagerplaetzeZuordnungEntnahme { get; } = new LagerPositionCollection();
        public ChargenPositionCollection ChargenEntnahme { get; } = new ChargenPositionCollection();
        public ChargenPositionCollection ChargenZugang { get; } = new ChargenPositionCollection();
        public SeriennummerPositionCollection SeriennummernEntnahme { get; } = new SeriennummerPositionCollection();
        public SeriennummerPositionCollection SeriennummernZugang { get; } = new SeriennummerPositionCollection();

        /// <summary>The places (those assigned for withdrawal first) each with the batches and serial numbers booked on it.</summary>
        public LagerPositionCollection LagerplaetzeFillWithChildData()
        {
            var result = new LagerPositionCollection();
            foreach (var platz in LagerplaetzeZuordnungEntnahme.Count > 0 ? LagerplaetzeZuordnungEntnahme : Lagerplaetze)
            {
                var pos = new LagerPosition { PlatzHandle = platz.PlatzHandle, Kurzbezeichnung = platz.Kurzbezeichnung, BestandsHandle = platz.BestandsHandle, Menge = platz.Menge, MengeBasis = platz.MengeBasis, Bestand = platz.Bestand };
                foreach (var c in ChargenEntnahme.FindAll(c => c.PlatzHandle == platz.PlatzHandle))
                    pos.ChargenCollection.Add(new ChargenEintrag { Charge = c.Charge, Menge = c.Menge, Verfallsdatum = c.Verfallsdatum, Langtext = c.Langtext, PlatzId = c.PlatzHandle });
                foreach (var c in ChargenZugang.FindAll(c => c.PlatzHandle == platz.PlatzHandle))
                    pos.ChargenCollection.Add(new ChargenEintrag { Charge = c.Charge, Menge = c.Menge, Verfallsdatum = c.Verfallsdatum, Langtext = c.Langtext, PlatzId = c.PlatzHandle });
                foreach (var s in SeriennummernEntnahme.FindAll(s => s.PlatzHandle == platz.PlatzHandle))
                    pos.SeriennummernEintraege.Add(s.ToEintrag());
                foreach (var s in SeriennummernZugang.FindAll(s => s.PlatzHandle == platz.PlatzHandle))
                    pos.SeriennummernEintraege.Add(s.ToEintrag());
                result.Add(pos);
            }
            return result;
        }
    }
}
