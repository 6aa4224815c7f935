// Stand-in for the Renlarex host: a sales plan (Renlarex.OfficeLine.Wawi.Absatzplanung.Plan), a row of ELBELORArtikelplanung
// with its positions in ELBELORArtikelplanungPositionen. Read loads a plan by its number, Save writes header and positions.
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace Renlarex.OfficeLine.Wawi.Absatzplanung
{
    public class Plan
    {
        public Mandant Mandant { get; private set; }
        public ApplicationStateInfo Errors { get; } = new ApplicationStateInfo();
        public int PlanHandle { get; set; }
        public string Plannummer { get; set; }
        public string Matchcode { get; set; }
        public string Bezeichnung1 { get; set; }
        public string Bezeichnung2 { get; set; }
        public Planarten Planart { get; set; }
        public IntervallArten IntervallArt { get; set; }
        public AbsatzZeitpunkte AbsatzZeitpunkt { get; set; }
        public DateTime PlanungStart { get; set; }
        public DateTime PlanungEnde { get; set; }
        public bool IstAktiv { get; set; }
        public string BenutzerErstellt { get; set; }
        public DateTime DatumErstellt { get; set; }
        public string BenutzerGeaendert { get; set; }
        public DateTime DatumGeaendert { get; set; }
        public List<PlanPosition> Positionen { get; } = new List<PlanPosition>();
        public string Memo { get; set; } = string.Empty;

        /// <summary>Sets start and end of the plan to the first and last date of its positions (when it has any).</summary>
        public void TermineUpdate()
        {
            if (Positionen.Count == 0) return;
            PlanungStart = Positionen.Min(p => p.Datum);
            PlanungEnde = Positionen.Max(p => p.Datum);
        }

        /// <summary>A new, empty plan of the company.</summary>
        public bool Initialize(Mandant mandant)
        {
            Mandant = mandant;
            return mandant != null;
        }

        public bool Initialize(Mandant mandant, string plannummer)
        {
            Plannummer = plannummer;
            return Initialize(mandant);
        }

        internal static IDbCommand Command(Mandant mandant, string sql, params object[] nameValues)
        {
            var cmd = mandant.MainDevice.ConnectionAdoNet.RealConnection.CreateCommand();
            cmd.Transaction = mandant.MainDevice.ConnectionAdoNet.RealTransaction;
            cmd.CommandText = sql;
            for (int i = 0; i + 1 < nameValues.Length; i += 2)
            {
                var p = cmd.CreateParameter();
                p.ParameterName = (string)nameValues[i];
                p.Value = nameValues[i + 1] ?? DBNull.Value;
                cmd.Parameters.Add(p);
            }
            return cmd;
        }

        internal static T Get<T>(IDataRecord r, string name, T def = default(T))
        {
            int i = r.GetOrdinal(name);
            if (r.IsDBNull(i)) return def;
            var t = Nullable.GetUnderlyingType(typeof(T)) ?? typeof(T);
            return (T)(t.IsEnum ? Enum.ToObject(t, Convert.ToInt32(r.GetValue(i), CultureInfo.InvariantCulture)) : Convert.ChangeType(r.GetValue(i), t, CultureInfo.InvariantCulture));
        }

        /// <summary>Loads plan <paramref name="plannummer"/> with its positions; false with an error when there is none.</summary>
        public bool Read(string plannummer)
        {
            using (var cmd = Command(Mandant, "SELECT * FROM ELBELORArtikelplanung WHERE Mandant = @man AND Plannummer = @nr", "man", Mandant.Id, "nr", plannummer))
            using (var r = cmd.ExecuteReader())
            {
                if (!r.Read())
                {
                    Errors.AppendError(25020, "Absatzplan '" + plannummer + "' nicht gefunden.");
                    return false;
                }
                PlanHandle = Get<int>(r, "PlanID");
                Plannummer = plannummer;
                Matchcode = Get<string>(r, "Matchcode");
                Bezeichnung1 = Get<string>(r, "Bezeichnung1");
                Bezeichnung2 = Get<string>(r, "Bezeichnung2");
                Planart = Get<Planarten>(r, "Planart");
                IntervallArt = Get<IntervallArten>(r, "Intervallart");
                AbsatzZeitpunkt = Get<AbsatzZeitpunkte>(r, "Absatzzeitpunkt");
                PlanungStart = Get<DateTime>(r, "PlanungStart");
                PlanungEnde = Get<DateTime>(r, "PlanungEnde");
                IstAktiv = Get<short>(r, "Aktiv") != 0;
                BenutzerErstellt = Get<string>(r, "AngelegtVon");
                DatumErstellt = Get<DateTime>(r, "AngelegtAm");
                BenutzerGeaendert = Get<string>(r, "GeaendertVon");
                DatumGeaendert = Get<DateTime>(r, "GeaendertAm");
            }
            Positionen.Clear();
            using (var cmd = Command(Mandant, "SELECT * FROM ELBELORArtikelplanungPositionen WHERE Mandant = @man AND PlanID = @id ORDER BY Datum, Artikelnummer", "man", Mandant.Id, "id", PlanHandle))
            using (var r = cmd.ExecuteReader())
                while (r.Read())
                    Positionen.Add(new PlanPosition
                    {
                        PlanPositionHandle = Get<int>(r, "PlanPosID"),
                        PlanHandle = PlanHandle,
                        Artikelnummer = Get<string>(r, "Artikelnummer"),
                        AuspraegungHandle = Get<int>(r, "AuspraegungID"),
                        Artikelgruppe = Get<string>(r, "Artikelgruppe"),
                        Datum = Get<DateTime>(r, "Datum"),
                        MengeBasis0 = Get<decimal>(r, "MengeBasis0"),
                        BenutzerErstellt = Get<string>(r, "AngelegtVon"),
                        DatumErstellt = Get<DateTime>(r, "AngelegtAm"),
                        BenutzerGeaendert = Get<string>(r, "GeaendertVon"),
                        DatumGeaendert = Get<DateTime>(r, "GeaendertAm")
                    });
            return true;
        }

        /// <summary>Writes the plan and all its positions (a new position gets its id); false with the error when it fails.</summary>
        public bool Save()
        {
            if (string.IsNullOrWhiteSpace(Plannummer)) Errors.AppendError(25020, "Keine Plannummer.");
            if (PlanHandle == 0) Errors.AppendError(25020, "Kein Plan-Handle.");
            if (Errors.NumberOfErrors > 0) return false;
            var dev = Mandant.MainDevice;
            dev.GenericConnection.BeginTransaction();
            try
            {
                Command(Mandant, "DELETE FROM ELBELORArtikelplanung WHERE Mandant = @man AND PlanID = @id", "man", Mandant.Id, "id", PlanHandle).ExecuteNonQuery();
                Command(Mandant, "INSERT INTO ELBELORArtikelplanung (Mandant, PlanID, Plannummer, Matchcode, Bezeichnung1, Bezeichnung2, Planart, Intervallart, Absatzzeitpunkt, PlanungStart, PlanungEnde, Aktiv, AngelegtVon, AngelegtAm, GeaendertVon, GeaendertAm) "
                        + "VALUES (@man, @id, @nr, @mc, @b1, @b2, @art, @int, @zp, @start, @ende, @aktiv, @av, @aa, @gv, @ga)",
                    "man", Mandant.Id, "id", PlanHandle, "nr", Plannummer, "mc", Matchcode, "b1", Bezeichnung1, "b2", Bezeichnung2, "art", (short)Planart, "int", (short)IntervallArt,
                    "zp", (short)AbsatzZeitpunkt, "start", PlanungStart, "ende", PlanungEnde, "aktiv", (short)(IstAktiv ? -1 : 0), "av", BenutzerErstellt, "aa", DatumErstellt,
                    "gv", BenutzerGeaendert, "ga", DatumGeaendert).ExecuteNonQuery();
                Command(Mandant, "DELETE FROM ELBELORArtikelplanungPositionen WHERE Mandant = @man AND PlanID = @id", "man", Mandant.Id, "id", PlanHandle).ExecuteNonQuery();
                foreach (var p in Positionen)
                {
                    p.PlanHandle = PlanHandle;
                    if (p.PlanPositionHandle == 0) p.PlanPositionHandle = dev.GetTan("ELBELORArtikelplanungPositionen", Mandant.Id);
                    Command(Mandant, "INSERT INTO ELBELORArtikelplanungPositionen (Mandant, PlanPosID, PlanID, Artikelnummer, AuspraegungID, Artikelgruppe, Datum, MengeBasis0, AngelegtVon, AngelegtAm, GeaendertVon, GeaendertAm) "
                            + "VALUES (@man, @pos, @id, @art, @ausp, @grp, @datum, @menge, @av, @aa, @gv, @ga)",
                        "man", Mandant.Id, "pos", p.PlanPositionHandle, "id", PlanHandle, "art", p.Artikelnummer, "ausp", p.AuspraegungHandle, "grp", p.Artikelgruppe,
                        "datum", p.Datum, "menge", p.MengeBasis0, "av", p.BenutzerErstellt, "aa", p.DatumErstellt, "gv", p.BenutzerGeaendert, "ga", p.DatumGeaendert).ExecuteNonQuery();
                }
                dev.GenericConnection.CommitTransaction();
                return true;
            }
            catch (Exception ex)
            {
                dev.GenericConnection.RollbackTransaction();
                Errors.AppendException(ex);
                return false;
            }
        }
    }
}
