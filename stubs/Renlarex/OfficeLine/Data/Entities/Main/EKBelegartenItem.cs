// Stand-in for the Renlarex host: EKBelegartenItem (Renlarex.OfficeLine.Data.Entities.Main), a row of KHKEKBelegarten. Its user-defined fields (USER_…, 063) come with the row.
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class EKBelegartenItem : EntityItem
    {
        public string Kennzeichen { get; set; }
        /// <summary>Stock effect of the document type: negative withdraws, 0 none, positive adds.</summary>
        public short LagerbuchungWirkung { get; set; }
        public short GleichgewichtsstatistikValue { get; set; }
        public bool Lagerbuchung { get; set; }
        public bool MitFibuUebergabe { get; set; }
    }
}
