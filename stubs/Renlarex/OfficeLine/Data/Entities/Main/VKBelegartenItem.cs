// Stand-in for the Renlarex host: VKBelegartenItem (Renlarex.OfficeLine.Data.Entities.Main), a row of KHKVKBelegarten. Its user-defined fields (USER_…, 063) come with the row.
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class VKBelegartenItem : EntityItem
    {
        public string Kennzeichen { get; set; }
        /// <summary>Stock effect of the document type: negative withdraws, 0 none, positive adds.</summary>
        public short LagerbuchungWirkung { get; set; }
        public short GleichgewichtsstatistikValue { get; set; }
        public bool Lagerbuchung { get; set; }
        public bool MitFibuUebergabe { get; set; }
        /// <summary>Balance-statistics effect on the delivered quantity; whether the type books returns, and their effect (097).</summary>
        public short GGGeliefertWirkung { get; set; }
        public bool GGRetour { get; set; }
        public short GGRetourWirkung { get; set; }
    }
}
