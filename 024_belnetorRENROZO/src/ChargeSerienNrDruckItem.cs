/*
 * Holds one label print job: the article, variant, batch or serial number, printer, report, label
 * count and preview flag, plus whether the job has been printed. ID can be changed only through
 * SetId, which the data class calls after an insert. The printed flag can be set either through
 * the property or through SetIstGedruckt, and both write the same field.
 */
using belnetor.Shared.Data;

namespace belnetor.RENROZO
{
    public class ChargeSerienNrDruckItem
    {
        private bool _istGedruckt;

        public ChargeSerienNrDruckItem()
        { }

        /// <summary>
        /// Sets every property except IstGedruckt, which stays false until it is set.
        /// </summary>
        public ChargeSerienNrDruckItem(
            int id,
            short mandantId,
            string artikelnummer,
            int auspraegungId,
            string chargeSerienNr,
            string kennzeichen,
            string drucker,
            string bericht,
            short anzahlEtiketten,
            bool druckMitVorschau)
                : this()
        {
            ID = id;
            MandantId = mandantId;
            Artikelnummer = artikelnummer;
            AuspraegungID = auspraegungId;
            ChargeSerienNr = chargeSerienNr;
            Kennzeichen = kennzeichen;
            Bericht = bericht;
            Drucker = drucker;
            AnzahlEtiketten = anzahlEtiketten;
            DruckMitVorschau = druckMitVorschau;
        }

        public int ID { get; private set; }

        /// <summary>
        /// Maps to the Mandant column, which is the column the data class filters on.
        /// </summary>
        [SqlColumnNameProperty("Mandant")]
        public short MandantId { get; }

        public string Artikelnummer { get; }

        public int AuspraegungID { get; }

        public string ChargeSerienNr { get; }

        public string Kennzeichen { get; }

        public string Drucker { get; set; }

        public string Bericht { get; set; }

        public short AnzahlEtiketten { get; }

        public bool DruckMitVorschau { get; set; }

        public bool IstGedruckt
        {
            get { return _istGedruckt; }
            set { _istGedruckt = value; }
        }

        public void SetId(int value)
        {
            ID = value;
        }

        public void SetIstGedruckt(bool value)
        {
            _istGedruckt = value;
        }
    }
}
