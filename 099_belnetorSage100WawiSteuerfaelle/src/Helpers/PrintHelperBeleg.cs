using System;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;

namespace belnetor.Sage100.Wawi.Steuerfaelle.Helpers
{
    /// <summary>Adds the text of the document's tax case to the document being printed.</summary>
    public class PrintHelperBeleg
    {
        private readonly Mandant _mandant;
        private readonly Beleg _beleg;

        public int ConnectionID { get; }
        public bool IstPrepareInfoDruck { get; }
        public int InfodruckHandle { get; }
        public bool IstUebersetzung { get; }

        public PrintHelperBeleg(Mandant mandant, Beleg beleg, int connectionID, bool istPrepareInfoDruck, int infodruckHandle, bool istUebersetzung)
        {
            _mandant = mandant;
            _beleg = beleg;
            ConnectionID = connectionID;
            IstPrepareInfoDruck = istPrepareInfoDruck;
            InfodruckHandle = infodruckHandle;
            IstUebersetzung = istUebersetzung;
        }

        /// <summary>
        /// The tax-free text (IGSteuerfreiText) of the document's tax case becomes the last line of the printed footer
        /// text, once per document; a document without a tax case or with an empty text prints as it is.
        /// </summary>
        public void AddZusatzinformationen()
        {
            if (_beleg == null) return;
            var fall = SteuercodeHelper.GetSteuerfall(_mandant,
                ConversionHelper.ToString(_beleg.UserProperties["USER_Abgangsort"]?.Value),
                SteuercodeHelper.ErmittleLandRechnungsempfaenger(_mandant, _beleg.Erfassungsart, _beleg.A0Land, _beleg.A0Konto, _beleg.A2Land, _beleg.VKRechnungsempfaenger),
                SteuercodeHelper.ErmittleLieferLand(_mandant, _beleg.Erfassungsart, _beleg.A0Land, _beleg.A1Land));
            var text = fall?.IGSteuerfreiText;
            if (string.IsNullOrWhiteSpace(text) || (_beleg.Fusstext ?? string.Empty).Contains(text)) return;
            _beleg.Fusstext = string.IsNullOrEmpty(_beleg.Fusstext) ? text : _beleg.Fusstext + Environment.NewLine + text;
        }
    }
}
