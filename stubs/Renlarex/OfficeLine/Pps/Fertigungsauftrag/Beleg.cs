// Stand-in for the Renlarex host: a production order (FA) read from ELBELORPpsFaBelege with its positions,
// and its sub-assembly orders (Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg).
using System;
using System.Collections.Generic;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace Renlarex.OfficeLine.Pps.Fertigungsauftrag
{
    public class Beleg
    {
        private readonly Mandant _mandant;

        public Beleg(Mandant mandant) { _mandant = mandant; }

        public int BelegHandle { get; set; }
        public int StrukturHandle { get; set; }
        public string Artikelnummer { get; set; } = string.Empty;
        public int AuspraegungsHandle { get; set; }
        public int PlatzHandle { get; set; }
        public string Fertigungsart { get; set; } = string.Empty;
        public decimal Sollmenge { get; set; }
        public decimal Fertigungsmenge { get; set; }
        public decimal IstMenge { get; set; }
        public bool IstAktiv { get; set; }
        public bool IstBeendet { get; set; }
        public List<BelegPosition> Positionen { get; } = new List<BelegPosition>();
        /// <summary>The sub-assembly orders (same structure) when loaded with them.</summary>
        public List<Beleg> Belege { get; } = new List<Beleg>();
        public ApplicationStateInfo Errors { get; } = new ApplicationStateInfo();

        public void Initialize()
        {
            Positionen.Clear();
            Belege.Clear();
            Errors.Clear();
        }

        /// <summary>Reads the order and its positions; false (and an error) when it does not exist.</summary>
        public bool Load(int belegHandle, bool mitUnterbaugruppen)
        {
            Initialize();
            var conn = _mandant.MainDevice.GenericConnection;
            using (var r = conn.ExecuteReader("SELECT * FROM ELBELORPpsFaBelege WHERE Mandant = " + _mandant.Id + " AND BelID = " + belegHandle))
            {
                if (!r.Read())
                {
                    Errors.AppendError(5100, "Fertigungsauftrag " + belegHandle + " ist nicht vorhanden.");
                    return false;
                }
                BelegHandle = belegHandle;
                StrukturHandle = r.GetInt32("StrukturID");
                Artikelnummer = r.GetString("Artikelnummer");
                AuspraegungsHandle = r.GetInt32("AuspraegungID");
                PlatzHandle = r.GetInt32("PlatzID");
                Fertigungsart = r.GetString("Fertigungsart");
                Sollmenge = r.GetDecimal("Sollmenge");
                Fertigungsmenge = r.GetDecimal("Fertigungmenge");
                IstMenge = r.GetDecimal("Istmenge");
                IstAktiv = ConversionHelper.IsNullValue(r["Aktiv"]) || r.GetDBBoolean("Aktiv");
                IstBeendet = r.GetDBBoolean("IstBeendet");
            }
            using (var r = conn.ExecuteReader("SELECT * FROM ELBELORPpsFaBelegePositionen WHERE Mandant = " + _mandant.Id + " AND BelID = " + belegHandle + " ORDER BY Position, BelPosID"))
                while (r.Read()) Positionen.Add(new BelegPosition(r));
            foreach (var p in Positionen) p.LoadArbeitsgaenge(_mandant);
            if (mitUnterbaugruppen && StrukturHandle != 0)
            {
                var ids = new List<int>();
                using (var r = conn.ExecuteReader("SELECT BelID FROM ELBELORPpsFaBelege WHERE Mandant = " + _mandant.Id + " AND StrukturID = " + StrukturHandle + " AND BelID <> " + belegHandle + " ORDER BY BelID"))
                    while (r.Read()) ids.Add(Convert.ToInt32(r.GetValue(0)));
                foreach (var id in ids)
                {
                    var sub = new Beleg(_mandant);
                    if (sub.Load(id, false)) Belege.Add(sub);
                }
            }
            return true;
        }

        /// <summary>Marks the order as ended (IstBeendet, actual end date).</summary>
        public bool BelegBeenden(int belegHandle, Mandant mandant, bool mitUnterbaugruppen)
        {
            var cmd = mandant.MainDevice.GenericConnection.CreateSqlStringCommand("UPDATE ELBELORPpsFaBelege SET IstBeendet = -1, Istendtermin = @ende WHERE Mandant = @man AND BelID = @id");
            cmd.AppendInParameter("ende", typeof(DateTime), DateTime.Now);
            cmd.AppendInParameter("man", typeof(short), mandant.Id);
            cmd.AppendInParameter("id", typeof(int), belegHandle);
            if (cmd.ExecuteNonQuery() == 0)
            {
                Errors.AppendError(5100, "Fertigungsauftrag " + belegHandle + " ist nicht vorhanden.");
                return false;
            }
            if (belegHandle == BelegHandle) IstBeendet = true;
            return true;
        }
    }
}
