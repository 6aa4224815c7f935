/*
 * Writes a number into the required "_LicenseValue" parameter: the two-digit year text, followed
 * by the text of the current day of the year, converted to an integer. A missing parameter, or any
 * other failure, becomes a cancel carrying the exception message.
 */
using System;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.Shared.RealTimeData.Common;
using belnetor.Shared;

namespace belnetor.Sage100.RealTimeData.Makros
{
    public class LicenseDayOfYear : Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess.MacroProcessBase
    {
        protected override string Name
        {
            get
            {
                return "LicenseDayOfYear";
            }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                // Looks the parameter up by Name and fails early when it is absent, rather than
                // letting SetParameter run on a missing entry.
                if (!parameters.Any(p => p.Name == "_LicenseValue"))
                    throw new ArgumentNullException("_LicenseValue");

                // Joins the two parts as text before the integer conversion. For year digits "YY"
                // and day text "D", the input to the conversion is "YYD".
                string licenseValue = DateTime.Now.ToString("yy") + ConversionHelper.ToString((object)DateTime.Now.Date.GetCurrentDayOfYear());
                parameters.SetParameter("_LicenseValue", licenseValue.ToInt32());

                return parameters;
            }
            catch (Exception ex)
            {
                cancel = true;
                cancelMessage = ex.Message;

                return parameters;
            }
        }

        protected override void Prepare()
        {
            return;
        }
    }
}
