// Stand-in for the Renlarex host: a shift plan and its days (Renlarex.OfficeLine.Pps.Kalender.SchichtPlan; Schichttage
// holds its days by date).
using System;
using System.Collections.ObjectModel;

namespace Renlarex.OfficeLine.Pps.Kalender
{
    public class SchichtPlan
    {
        public SchichtPlan(string schichtplannummer) { Schichtplannummer = schichtplannummer; }

        public string Schichtplannummer { get; }
        public Schichttage Schichttage { get; } = new Schichttage();
    }

    public class Schichttage : KeyedCollection<DateTime, SchichtTag>
    {
        protected override DateTime GetKeyForItem(SchichtTag item) => item.Datum;
    }
}
