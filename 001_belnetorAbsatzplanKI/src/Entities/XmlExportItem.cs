/*
 * Bundles an export: the configuration plus weekly and monthly history lists. The parameterless
 * constructor creates all three parts. The other constructor creates the configuration and fills
 * it through AddConfigUser and AddConfigModels.
 */
using System.Collections.Generic;

namespace belnetor.AbsatzplanKI.Entities
{
    public class XmlExportItem
    {
        public XmlExportConfigItem Config { get; set; }
        public List<HistorieItem> HistorieWoche { get; set; }
        public List<HistorieItem> HistorieMonat { get; set; }

        #region XmlExportItem
        public XmlExportItem()
        {
            Config = new XmlExportConfigItem();
            HistorieWoche = new List<HistorieItem>();
            HistorieMonat = new List<HistorieItem>();
        }

        public XmlExportItem(string userName, string userCompany, string userMail, bool deepLoearning, bool arima, bool sarimax, bool rf, bool hwes, bool ensembleMean)
        {
            Config = new XmlExportConfigItem();
            AddConfigUser(userName, userCompany, userMail);
            AddConfigModels(deepLoearning, arima, sarimax, rf, hwes, ensembleMean);
        }
        #endregion

        /// <summary>
        /// Rebuilds Config or User first if either one has been set to null, so this can be called
        /// at any time; NameDesc is left unchanged.
        /// </summary>
        public void AddConfigUser(string userName, string userCompany, string userMail)
        {
            if (Config == null) Config = new XmlExportConfigItem();
            if (Config.User == null) Config.User = new XmlExportConfigUserItem();
            Config.User.Name = userName;
            Config.User.Company = userCompany;
            Config.User.Mail = userMail;
        }

        /// <summary>
        /// Applies the same null repair as AddConfigUser and sets six model flags, while GAM keeps
        /// its current value, which is false on a fresh configuration.
        /// </summary>
        public void AddConfigModels(bool deepLoearning, bool arima, bool sarimax, bool xgb, bool hwes, bool ensembleMean)
        {
            if (Config == null) Config = new XmlExportConfigItem();
            if (Config.Models == null) Config.Models = new XmlExportConfigModelsItem();
            Config.Models.DeepLearning = deepLoearning;
            Config.Models.ARIMA = arima;
            Config.Models.SARIMAX = sarimax;
            Config.Models.XGB = xgb;
            Config.Models.HWES = hwes;
            Config.Models.EnsembleMean = ensembleMean;
        }
    }
}
