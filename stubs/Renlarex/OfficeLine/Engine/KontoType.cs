// Stand-in for the Renlarex host: the kind of an account (Renlarex.OfficeLine.Engine.KontoType).
namespace Renlarex.OfficeLine.Engine
{
    public enum KontoType : short
    {
        Sachkonto = 0,
        Konto = 1,
        Kostenstelle = 2,
        Kostentraeger = 3,
        /// <summary>Subsidiary ledger (Nebenbuch) and revenue accounts, as the booking types of 050 name them.</summary>
        Nebenbuch = 4,
        Erloeskonto = Sachkonto,
        /// <summary>The ledger accounts of financial accounting (Sachkonten).</summary>
        Finanzrechnung = Sachkonto,
        /// <summary>Accounts of the chart of accounts (Sachkonten).</summary>
        PlanKonto = Sachkonto
    }
}
