// Stand-in for the Renlarex host: account lookup (Renlarex.OfficeLine.Engine.KontenManager): ledger accounts from
// ELBELORSachkonten, personal accounts (KontoType.Konto) from ELBELORKontokorrent, cost centres/units from
// ELBELORKostenstellen/ELBELORKostentraeger. Null when the account does not exist.
using System;
using System.Globalization;

namespace Renlarex.OfficeLine.Engine
{
    public class KontenManager
    {
        private readonly Mandant _man;

        public KontenManager(Mandant man) { _man = man; }

        public Konto GetKonto(string kontonummer, short kontoTyp)
        {
            if (string.IsNullOrEmpty(kontonummer)) return null;
            var typ = (KontoType)kontoTyp;
            string sql;
            switch (typ)
            {
                case KontoType.Konto: sql = "SELECT Kto, Matchcode, KtoArt, KtoArt FROM ELBELORKontokorrent WHERE Mandant = @m AND Kto = @k"; break;
                case KontoType.Kostenstelle: sql = "SELECT Kostenstelle, Bezeichnung, 'KS', 'KS' FROM ELBELORKostenstellen WHERE Mandant = @m AND Kostenstelle = @k"; break;
                case KontoType.Kostentraeger: sql = "SELECT Kostentraeger, Bezeichnung, 'KT', 'KT' FROM ELBELORKostentraeger WHERE Mandant = @m AND Kostentraeger = @k"; break;
                default: sql = "SELECT Kto, Bezeichnung, KtoArt, Preset FROM ELBELORSachkonten WHERE Mandant = @m AND Kto = @k"; break;
            }
            using (var cmd = _man.MainDevice.ConnectionAdoNet.RealConnection.CreateCommand())
            {
                cmd.Transaction = _man.MainDevice.ConnectionAdoNet.RealTransaction;
                cmd.CommandText = sql;
                Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, "m", _man.Id);
                Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, "k", kontonummer);
                using (var r = cmd.ExecuteReader())
                {
                    if (!r.Read()) return null;
                    Func<int, string> s = i => r.IsDBNull(i) ? null : Convert.ToString(r.GetValue(i), CultureInfo.InvariantCulture);
                    return new Konto { Kontonummer = s(0), Bezeichnung = s(1), Art = s(2), Preset = s(3), Typ = kontoTyp };
                }
            }
        }
    }
}
