using belnetor.Sage100.Integration.Telrirel;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.RENROZO.Helper
{
    /// <summary>
    /// The RENROZO settings of a document type (user fields of the sales or purchase document
    /// type by its Kennzeichen, as 097 reads USER_MitLadungstraeger): whether it asks for batch
    /// analyses, account analyses, the batch dialog, shipping units, their capture and labelling.
    /// An unknown Kennzeichen fails in BelegartenData; a type without the field asks for nothing.
    /// </summary>
    public static class BelegartHelper
    {
        public static EnumsRenrozo.ChargeAnalyseAbfrage ChargenAnalysenErfassung(Mandant man, string kennzeichen, Erfassungsart erfassungsart)
            => (EnumsRenrozo.ChargeAnalyseAbfrage)ConversionHelper.ToInt16(GetValue(man, kennzeichen, erfassungsart, "USER_ChargenAnalysenAbfrage"));

        public static bool ChargenAnalysenKtoErfassung(Mandant man, string kennzeichen, Erfassungsart erfassungsart)
            => ConversionHelper.ToBoolean(GetValue(man, kennzeichen, erfassungsart, "USER_MitChargenAnalysenKto"));

        public static bool ChargenDialogShow(Mandant man, string kennzeichen, Erfassungsart erfassungsart)
            => ConversionHelper.ToBoolean(GetValue(man, kennzeichen, erfassungsart, "USER_MitChargenDialog"));

        public static bool Versandeinheiten(Mandant man, string kennzeichen, Erfassungsart erfassungsart)
            => ConversionHelper.ToBoolean(GetValue(man, kennzeichen, erfassungsart, "USER_MitVersandeinheiten"));

        public static bool VersandeinheitenErfassung(Mandant man, string kennzeichen, Erfassungsart erfassungsart)
            => ConversionHelper.ToBoolean(GetValue(man, kennzeichen, erfassungsart, "USER_MitVersandeinheitenErfassung"));

        public static bool VersandeinheitenEtikettierung(Mandant man, string kennzeichen, Erfassungsart erfassungsart)
            => ConversionHelper.ToBoolean(GetValue(man, kennzeichen, erfassungsart, "USER_MitVersandeinheitenEtikettierung"));

        // 087's QS test report macro: whether the document type asks for a QS test report (USER_MitQSPruefProtokoll)
        public static bool QSPruefProtokoll(Mandant man, string kennzeichen, Erfassungsart erfassungsart)
            => ConversionHelper.ToBoolean(GetValue(man, kennzeichen, erfassungsart, "USER_MitQSPruefProtokoll"));

        private static object GetValue(Mandant man, string kennzeichen, Erfassungsart erfassungsart, string feld)
        {
            var fields = erfassungsart == Erfassungsart.Einkauf
                ? BelegartenData.GetEk(man, kennzeichen, false)?.UserDefinedFields
                : BelegartenData.GetVk(man, kennzeichen, false)?.UserDefinedFields;
            return fields != null && fields.Contains(feld) ? fields[feld].Value : null;
        }
    }
}
