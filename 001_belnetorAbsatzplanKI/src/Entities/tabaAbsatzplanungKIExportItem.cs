/*
 * Holds one row of Mandant, ConnId, article number and variant id. The four-argument constructor
 * sets all of them, while the empty one leaves the defaults of zero and null.
 */
namespace belnetor.AbsatzplanKI.Entities
{
    public class tabaAbsatzplanungKIExportItem
    {
        public short Mandant;
        public int ConnId;
        public string Artikelnummer;
        public int AuspraegungId;

        #region tabaAbsatzplanungKIExportItem
        public tabaAbsatzplanungKIExportItem() { }

        public tabaAbsatzplanungKIExportItem(short mandant, int connId, string artikelnummer, int auspraegungId)
        {
            Mandant = mandant;
            ConnId = connId;
            Artikelnummer = artikelnummer;
            AuspraegungId = auspraegungId;
        }
        #endregion        
    }
}
