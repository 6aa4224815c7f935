/*
 * Reads one integer mandant property through the mandant's main device connection and transaction,
 * and exposes it in two ways: cast to a ReportPrinterDefinition, or as a bool. Both methods query
 * the same property id with default 0, so they always read the same stored value.
 */
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;
using System;
using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.Wawi.Etikettierung.Helper
{
    public static class MandantPropertyHelper
    {
        public static ReportPrinterDefinition GetReportPrinterDefinition(Mandant mandant)
        {
            try
            {
                return (ReportPrinterDefinition)MandantPropertyManager.GetIntValue(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, 250200304, 0);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        public static bool GetReadStammdaten(Mandant mandant)
        {
            try
            {
                // True only for a stored value of 2, so 0 or 1 both give false.
                return MandantPropertyManager.GetIntValue(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, 250200304, 0) == 2;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
    }
}
