/*
 * Answers a client-side macro call that asks whether a document type, given as entry mode plus
 * code, carries load carriers. Execute reads the method name and inputs from the named parameters
 * and delegates to BelegartMitLadungstraeger. It then writes the answer back into the same
 * parameter collection, which it returns to the caller.
 */
using System;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.MacroProcess
{
    public class BelegerfassungLadungstraegerMacroProcess : MacroProcessBase
    {
        protected override string Name
        {
            get { return "BelegerfassungLadungstraegerMacroProcess"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = String.Empty;
                // Any _Method value other than the single case falls through the switch, so the
                // parameters come back unchanged.
                string methodName = ConversionHelper.ToString(parameters.TryGetItem("_Method").Value);
                switch (methodName)


                {
                    case "ValidateBelegartMitLadungstraeger":
                        Erfassungsart erfassungsart = (Erfassungsart)ConversionHelper.ToInt32(parameters.TryGetItem("_Erfassungsart").Value);
                        string kennzeichen = ConversionHelper.ToString(parameters.TryGetItem("_Kennzeichen").Value);
                        NamedParameter mitLadungstraeger = parameters.TryGetItem("_BelegartMitLadungstraeger");
                        // The result is written in place on the existing
                        // _BelegartMitLadungstraeger item: true becomes "-1" and false becomes
                        // "0".
                        mitLadungstraeger.Value = BelegartMitLadungstraeger(erfassungsart, kennzeichen) ? "-1" : "0";
                        break;
                }

                return parameters;
            }
            catch (Exception ex)
            {
                // Exceptions are logged and then rethrown, so the caller still sees the failure.
                TraceLog.LogException(ex);
                throw;
            }
        }

        protected override void Prepare()
        {
            // no implementation needed
        }

        /// <summary>
        /// Sales codes are looked up among sales document types and purchase codes among purchase
        /// ones. Any other entry mode, or a code with no matching document type, yields false.
        /// </summary>
        public bool BelegartMitLadungstraeger(Erfassungsart erfassungsart, string kennzeichen)
        {

            if (erfassungsart == Erfassungsart.Verkauf)
            {

                BelegartVerkaufItem belegartItem = BelegartenData.GetVk(Mandant, kennzeichen, false);

                return belegartItem == null ? false : ConversionHelper.ToBoolean(belegartItem.UserDefinedFields["USER_MitLadungstraeger"].Value);

            }
            if (erfassungsart == Erfassungsart.Einkauf)
            {

                BelegartEinkaufItem belegartItem = BelegartenData.GetEk(Mandant, kennzeichen, false);

                return belegartItem == null ? false : ConversionHelper.ToBoolean(belegartItem.UserDefinedFields["USER_MitLadungstraeger"].Value);
            }
            return false;
        }
    }
}
