/*
 * Holds forecast rows read back from an import, split into weekly and monthly lists that the
 * constructor creates empty.
 */
using System.Collections.Generic;

namespace belnetor.AbsatzplanKI.Entities
{
    public class XmlImportItem
    {
        public List<XmlImportPredictionElement> XmlImportPredictionsWeek { get; set; }
        public List<XmlImportPredictionElement> XmlImportPredictionsMonth { get; set; }

        #region XmlImportItem
        public XmlImportItem()
        {
            XmlImportPredictionsWeek = new List<XmlImportPredictionElement>();
            XmlImportPredictionsMonth = new List<XmlImportPredictionElement>();
        }
        #endregion
    }

    /// <summary>
    /// Field names here keep underscores (Ensemble_Mean, Deep_Learning, Bestes_Modell), unlike
    /// VorhersageImportSubItem, and Date is a string. Moving a row into a sub-item therefore means
    /// mapping the names and parsing the date.
    /// </summary>
    public class XmlImportPredictionElement
    {
        public int index;
        public int level_0;
        public decimal row_id;
        public string Date;
        public decimal Vorhersage;
        public string Artikelnummer;
        public int AuspraegungsID;
        public decimal Ensemble_Mean;
        public decimal ARIMA;
        public decimal SARIMAX;
        public decimal HWES;
        public decimal Deep_Learning;
        public decimal GAM;
        public string Bestes_Modell;
        public decimal XGB;
    }
}
