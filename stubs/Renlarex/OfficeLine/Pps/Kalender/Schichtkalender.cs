// Stand-in for the Renlarex host: the shift calendar of production, shift plans with their days and shift models
// with their breaks, read from ELBELORPpsSchichtplanTage and ELBELORPpsSchichtmodellPausen
// (Renlarex.OfficeLine.Pps.Kalender.Schichtkalender).
using System;
using System.Collections.ObjectModel;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Pps.Kalender
{
    public class Schichtkalender
    {
        private Mandant _mandant;

        public Schichtplaene Schichtplaene { get; } = new Schichtplaene();
        public Schichtmodelle Schichtmodelle { get; } = new Schichtmodelle();

        public void Initialize(Mandant mandant, bool a, bool b)
        {
            _mandant = mandant;
            Schichtplaene.Clear();
            Schichtmodelle.Clear();
        }

        /// <summary>Reads the plans' days from <paramref name="datum"/> on (for <paramref name="tage"/> days) and every
        /// shift model with its breaks.</summary>
        public void Read(string schichtplannummer, int tage, SchichtRessourceCollection ressourcen, bool a, bool b, bool c, bool d, DateTime datum)
        {
            Schichtplaene.Clear();
            Schichtmodelle.Clear();
            var conn = _mandant.MainDevice.GenericConnection;
            var cmd = conn.CreateSqlStringCommand("SELECT Schichtplannummer, Datum, Schichtmodell FROM ELBELORPpsSchichtplanTage WHERE Mandant = @man AND Datum >= @von AND Datum < @bis"
                                                 + (string.IsNullOrEmpty(schichtplannummer) ? "" : " AND Schichtplannummer = @plan"));
            cmd.AppendInParameter("man", typeof(short), _mandant.Id);
            cmd.AppendInParameter("von", typeof(DateTime), datum.Date);
            cmd.AppendInParameter("bis", typeof(DateTime), datum.Date.AddDays(Math.Max(1, tage)));
            if (!string.IsNullOrEmpty(schichtplannummer)) cmd.AppendInParameter("plan", typeof(string), schichtplannummer);
            using (var r = cmd.ExecuteReader())
                while (r.Read())
                {
                    var nummer = r.GetString("Schichtplannummer");
                    if (!Schichtplaene.Contains(nummer)) Schichtplaene.Add(new SchichtPlan(nummer));
                    var tag = new SchichtTag(r.GetDateTime("Datum").Date, r.GetString("Schichtmodell"));
                    if (!Schichtplaene[nummer].Schichttage.Contains(tag.Datum)) Schichtplaene[nummer].Schichttage.Add(tag);
                }
            using (var r = conn.ExecuteReader("SELECT Schichtmodell, PausenStart, PausenEnde FROM ELBELORPpsSchichtmodellPausen WHERE Mandant = " + _mandant.Id + " ORDER BY Schichtmodell, PausenStart"))
                while (r.Read())
                {
                    var modell = r.GetString("Schichtmodell");
                    if (!Schichtmodelle.Contains(modell)) Schichtmodelle.Add(new SchichtModell(modell));
                    Schichtmodelle[modell].SchichtmodellPausen.Add(new SchichtModellPosition { PausenStart = r.GetString("PausenStart"), PausenEnde = r.GetString("PausenEnde") });
                }
        }
    }

    /// <summary>The shift plans of a calendar by number.</summary>
    public class Schichtplaene : KeyedCollection<string, SchichtPlan>
    {
        public Schichtplaene() : base(StringComparer.OrdinalIgnoreCase) { }
        protected override string GetKeyForItem(SchichtPlan item) => item.Schichtplannummer;
    }

    /// <summary>The shift models of a calendar by name.</summary>
    public class Schichtmodelle : KeyedCollection<string, SchichtModell>
    {
        public Schichtmodelle() : base(StringComparer.OrdinalIgnoreCase) { }
        protected override string GetKeyForItem(SchichtModell item) => item.Schichtmodell;
    }
}
