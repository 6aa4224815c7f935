/*
 * Holds the configuration part of an export: user details and one on/off flag per forecast model.
 * The constructor creates both parts, so User and Models are not null on a new instance, although
 * the setters accept null.
 */
namespace belnetor.AbsatzplanKI.Entities
{
    public class XmlExportConfigItem
    {
        public XmlExportConfigUserItem User { get; set; }
        public XmlExportConfigModelsItem Models { get; set; }

        #region XmlExportConfigItem
        public XmlExportConfigItem()
        {
            User = new XmlExportConfigUserItem();
            Models = new XmlExportConfigModelsItem();
        }
        #endregion
    }

    public class XmlExportConfigUserItem
    {
        #region XmlExportConfigUserItem
        public XmlExportConfigUserItem() { }
        #endregion

        public string Name { get; set; }
        public string NameDesc { get; set; }
        public string Company { get; set; }
        public string Mail { get; set; }
    }

    public class XmlExportConfigModelsItem
    {
        #region XmlExportConfigModelsItem
        public XmlExportConfigModelsItem() { }
        #endregion

        /// <summary>
        /// XmlExportItem.AddConfigModels sets every flag here except GAM, which stays false unless
        /// it is set directly.
        /// </summary>
        public bool DeepLearning { get; set; }
        public bool HWES { get; set; }
        public bool ARIMA { get; set; }
        public bool SARIMAX { get; set; }
        public bool XGB { get; set; }
        public bool EnsembleMean { get; set; }
        public bool GAM { get; set; }
    }

}
