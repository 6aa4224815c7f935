namespace belnetor.Sage100.Wawi.Belegsteuerung.Helper
{
    public class Enum
    {
        /// <summary>Client setting MandantProperties.ModusFibuUebergabeBuchungsdatumBuchungsperiode: how posting date/period are replaced on FiBu hand-over.</summary>
        public enum ModusFibuUebergabeBuchungsdatumBuchungsperiode : int
        {
            Standard = 0,
            BuchungsperiodeValutadatum = 1,
            BuchungsdatumMonatsanfang = 2,
            BuchungsdatumMonatsmitte = 3,
            BuchungsdatumMonatsende = 4
        }
    }
}
