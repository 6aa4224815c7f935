// Stand-in for the Renlarex host: loads document types from KHKVKBelegarten / KHKEKBelegarten (Renlarex.OfficeLine.Wawi.BelegBasic.Belegarten).
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace Renlarex.OfficeLine.Wawi.BelegBasic
{
    public enum GleichgewichtsstatistikWirkung : short { Keine = 0, Erhoehen = 1, Vermindern = -1 }

    public class Belegarten
    {
        private readonly Mandant _man;

        public Belegarten() { }
        public Belegarten(Mandant man) { _man = man; }

        private static string Table(Erfassungsart erfassungsart) => erfassungsart == Erfassungsart.Verkauf ? "KHKVKBelegarten" : "KHKEKBelegarten";

        private static short Short(IDataRecord r, string name)
        {
            for (int i = 0; i < r.FieldCount; i++)
                if (string.Equals(r.GetName(i), name, StringComparison.OrdinalIgnoreCase))
                    return r.IsDBNull(i) ? (short)0 : Convert.ToInt16(r.GetValue(i), CultureInfo.InvariantCulture);
            return 0;
        }

        private static bool Flag(IDataRecord r, string name) => Short(r, name) != 0;

        private static string Text(IDataRecord r, string name)
        {
            for (int i = 0; i < r.FieldCount; i++)
                if (string.Equals(r.GetName(i), name, StringComparison.OrdinalIgnoreCase))
                    return r.IsDBNull(i) ? null : Convert.ToString(r.GetValue(i), CultureInfo.InvariantCulture);
            return null;
        }

        /// <summary>The document type <paramref name="kennzeichen"/>, null when it does not exist.</summary>
        public Belegart Belegart(Mandant man, Erfassungsart erfassungsart, string kennzeichen)
        {
            using (var cmd = man.MainDevice.ConnectionAdoNet.RealConnection.CreateCommand())
            {
                cmd.Transaction = man.MainDevice.ConnectionAdoNet.RealTransaction;
                cmd.CommandText = "SELECT * FROM " + Table(erfassungsart) + " WHERE Kennzeichen = @kz";
                var p = cmd.CreateParameter();
                p.ParameterName = "kz";
                p.Value = (object)kennzeichen ?? DBNull.Value;
                cmd.Parameters.Add(p);
                using (var r = cmd.ExecuteReader())
                {
                    if (!r.Read()) return null;
                    return new Belegart
                    {
                        Erfassungsart = erfassungsart,
                        Kennzeichen = Text(r, "Kennzeichen"),
                        Bezeichnung = Text(r, "Bezeichnung"),
                        Nummernkreis = Text(r, "Nummernkreis"),
                        FibuUebergabe = Flag(r, "FibuUebergabe"),
                        VKProjekt = Short(r, "Projekt"),
                        Lagerbuchung = Flag(r, "Lagerbuchung"),
                        LagerbuchungWirkung = Short(r, "LagerbuchungWirkung"),
                        LagerbewegungsartPositiv = Text(r, "LagerbewegungsartPositiv"),
                        GleichgewichtsStatistik = Short(r, "GG"),
                        GleichgewichtsStatistikBestellt = Flag(r, "GGBestellt"),
                        GleichgewichtsStatistikBestelltWirkung = Short(r, "GGBestelltWirkung"),
                        GleichgewichtsStatistikGeliefert = Flag(r, "GGGeliefert"),
                        GleichgewichtsStatistikGeliefertWirkung = Short(r, "GGGeliefertWirkung"),
                        GleichgewichtsStatistikBerechnet = Flag(r, "GGBerechnet"),
                        GleichgewichtsStatistikBerechnetWirkung = Short(r, "GGBerechnetWirkung"),
                        GleichgewichtsStatistikRetour = Flag(r, "GGRetour"),
                        GleichgewichtsStatistikKommissionGeliefert = Flag(r, "GGKommissionGeliefert"),
                        GleichgewichtsStatistikRetourWirkung = Short(r, "GGRetourWirkung"),
                        StatistikUmsatzWirkung = Short(r, "StatistikUmsatzWirkung")
                    };
                }
            }
        }

        /// <summary>Pre-sales documents (quote, order confirmation …): the sales types whose code starts with VA or VB.</summary>
        public static bool IstVorverkaufsbeleg(string kennzeichen, Erfassungsart erfassungsart) =>
            erfassungsart == Erfassungsart.Verkauf && kennzeichen != null && (kennzeichen.StartsWith("VA", StringComparison.OrdinalIgnoreCase) || kennzeichen.StartsWith("VB", StringComparison.OrdinalIgnoreCase));

        /// <summary>Codes of the invoice types whose "invoiced" statistic has the effect <paramref name="wirkung"/>, comma-separated.</summary>
        public string RechnungsbelegeGleichgewichtsstatistik(Mandant man, Erfassungsart erfassungsart, GleichgewichtsstatistikWirkung wirkung)
        {
            var list = new List<string>();
            using (var cmd = man.MainDevice.ConnectionAdoNet.RealConnection.CreateCommand())
            {
                cmd.Transaction = man.MainDevice.ConnectionAdoNet.RealTransaction;
                cmd.CommandText = "SELECT Kennzeichen FROM " + Table(erfassungsart) + " WHERE GGBerechnetWirkung = @w";
                var p = cmd.CreateParameter();
                p.ParameterName = "w";
                p.Value = (short)wirkung;
                cmd.Parameters.Add(p);
                using (var r = cmd.ExecuteReader())
                    while (r.Read()) list.Add(r.GetString(0));
            }
            return string.Join(",", list);
        }

        /// <summary>As above; the flag that 015 passes (True) changes nothing in the stand-in.</summary>
        public string RechnungsbelegeGleichgewichtsstatistik(Mandant man, Erfassungsart erfassungsart, GleichgewichtsstatistikWirkung wirkung, bool flag)
            => RechnungsbelegeGleichgewichtsstatistik(man, erfassungsart, wirkung);

        /// <summary>Codes of the document types matching the filter (a WHERE clause over the type table).</summary>
        public static List<string> BelegartenList(Mandant man, Erfassungsart erfassungsart, string filter, bool mitLeerzeile, bool mitBezeichnung, string sortierung)
        {
            var list = new List<string>();
            using (var cmd = man.MainDevice.ConnectionAdoNet.RealConnection.CreateCommand())
            {
                cmd.Transaction = man.MainDevice.ConnectionAdoNet.RealTransaction;
                cmd.CommandText = "SELECT Kennzeichen FROM " + Table(erfassungsart) + (string.IsNullOrWhiteSpace(filter) ? "" : " WHERE " + filter) + " ORDER BY Kennzeichen";
                using (var r = cmd.ExecuteReader())
                    while (r.Read()) list.Add(r.GetString(0));
            }
            return list;
        }
    }
}
