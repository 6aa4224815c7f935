/*
 * Wraps the print engine table calls for the condition data source and normalises condition
 * caption text positions in a sales document. All three methods log and rethrow any exception.
 */
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Konditionen.Properties;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.Konditionen.Print
{
    public static class PrintHelper
    {
        public static void InitializeTempTables(Mandant man, belnetor.Sage100.Integration.Print.PrintEngine printEngine)
        {
            try
            {
                // Scoped to the AbaPrintKonditionen source and ErfBelegVK.
                printEngine.ClearPrintTableData(man, PrintConstants.DataSourcePrintEngineKonditionen, Erfassungsart.ErfBelegVK);
            }
            catch (System.Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
        }

        public static void UpdateTempTables(Mandant man, belnetor.Sage100.Integration.Print.PrintEngine printEngine)
        {
            try
            {
                printEngine.UpdatePrintTableData(man, PrintConstants.DataSourcePrintEngineKonditionen, Erfassungsart.ErfBelegVK);
            }
            catch (System.Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
        }

        public static void Prepare(Mandant man, Beleg beleg)
        {
            try
            {
                BelegPosition positionDB = null;
                // Walks the positions by zero-based index, so a document with no positions does
                // nothing.
                for (int i = 0; i <= beleg.Positionen.Count - 1; i++)
                {
                    BelegPosition position = beleg.Positionen.ItemByIndex(i);
                    if (position.Positionstyp != Positionstyp.ArtikelText) { continue; }

                    if (position.Langtext.IndexOf(Resources.KondCaptionGroupFuss) <= -1) { continue; }

                    // The whole long text is replaced by the caption alone, which drops any other
                    // text around it.
                    position.Langtext = Resources.KondCaptionGroupFuss;
                    // The first position has no predecessor, so its article group is left as it
                    // is.
                    if (i > 0)
                    {
                        positionDB = beleg.Positionen.ItemByIndex(i - 1);
                        // Copies the group so PrintKonditionenBelegAbf can look up grouped
                        // conditions for this caption position.
                        position.Artikelgruppe = positionDB.Artikelgruppe;
                    }
                }
            }
            catch (System.Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
        }
    }
}
