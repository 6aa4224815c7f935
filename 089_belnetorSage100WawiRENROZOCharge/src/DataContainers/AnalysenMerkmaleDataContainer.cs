/*
 * Extends the base analysis-characteristic container with a "Pflichtfeld" field that holds the
 * inverse of the item's Nullable flag. ToDataContainer builds the base container, adds the field
 * and wraps the result, while FromDataContainer reads the base item and then changes Nullable only
 * when the field is present.
 */
using Renlarex.Core.Data;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataContainers
{
    public class AnalysenMerkmaleDataContainer : Wawi.RENROZO.Chargen.RealTimeData.DataContainers.AnalysenMerkmaleDataContainer
    {
        public AnalysenMerkmaleDataContainer()
            : base()
        { }

        public AnalysenMerkmaleDataContainer(DataContainer dc)
            : base(dc)
        { }

        public static new AnalysenMerkmaleDataContainer ToDataContainer(Wawi.RENROZO.Chargen.Entities.AnalysenMerkmaleItem bo)
        {
            var dc = Wawi.RENROZO.Chargen.RealTimeData.DataContainers.AnalysenMerkmaleDataContainer.ToDataContainer(bo);
            dc.Fill("Pflichtfeld", !bo.Nullable);
            return new AnalysenMerkmaleDataContainer(dc);
        }

        /// <summary>
        /// Declared with new, so a call made through a reference typed as the base container runs
        /// the base version and skips the Pflichtfeld handling.
        /// </summary>
        public new Wawi.RENROZO.Chargen.Entities.AnalysenMerkmaleItem FromDataContainer(Renlarex.OfficeLine.Engine.Mandant man)
        {
            var bo = base.FromDataContainer(man);
            // A missing field leaves Nullable as the base produced it; a field value of true
            // yields Nullable false.
            if (ContainsField("Pflichtfeld")) bo.Nullable = !Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToBoolean(this["Pflichtfeld"]);
            return bo;
        }

    }
}
