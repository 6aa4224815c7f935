// Stand-in for the Renlarex host: fixed accounts of the company (Renlarex.OfficeLine.Engine.FestkontenManager),
// read from ELBELORFestkonten (Typ, valid from period AbPeriode); a type without a row gives an account without number.
namespace Renlarex.OfficeLine.Engine
{
    public class FestkontenManager
    {
        private readonly Mandant _man;

        public FestkontenManager(Mandant man) { _man = man; }

        public Konto GetFestkonto(short typ, int periode) => GetFestkonto(typ, periode, 0);

        public Konto GetFestkonto(short typ, int periode, int variante)
        {
            using (var cmd = _man.MainDevice.ConnectionAdoNet.RealConnection.CreateCommand())
            {
                cmd.Transaction = _man.MainDevice.ConnectionAdoNet.RealTransaction;
                cmd.CommandText = "SELECT Kto FROM ELBELORFestkonten WHERE Mandant = @m AND Typ = @t AND AbPeriode <= @p ORDER BY AbPeriode DESC LIMIT 1";
                Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, "m", _man.Id);
                Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, "t", typ);
                Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, "p", periode);
                var kto = cmd.ExecuteScalar() as string;
                return new Konto { Kontonummer = kto };
            }
        }
    }
}
