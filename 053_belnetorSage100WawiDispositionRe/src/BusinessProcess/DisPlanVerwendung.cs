/*
 * Prepares data through DispoPlanVerwendung.PrepareData from four custom parameters: ConnID,
 * Artikelnummer, AuspraegungID and Standort. A ConnID of 0 is replaced by a drawn ID, and the ID
 * actually used is written back into the ConnID parameter. Later reads of that parameter then see
 * the same value that PrepareData received.
 */
using Renlarex.OfficeLine.Shared.RealTimeData.BusinessProcesses;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Core.Tools;

using System.Data.Common;
using belnetor.Sage100.Integration.Data;

using Renlarex.Core.Data;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.BusinessProcess
{
    public class DisPlanVerwendung : Renlarex.OfficeLine.Shared.RealTimeData.BusinessProcesses.BusinessProcessBase
    {
        protected override string Name => "DisArtikelGraph";

        /// <summary>
        /// The generator and its lock are static, so every instance in the process shares one
        /// System.Random. Because System.Random is not thread-safe, each draw is serialized on
        /// s_connIDRandomLock.
        /// </summary>
        private static readonly System.Random s_connIDRandom = new System.Random();
        private static readonly object s_connIDRandomLock = new object();

        protected override RowSet GetData(RowSet rows)
        {
            return rows;
        }

        protected override Row GetTotalLine(RowSet originalData, RowSet handledData, RowSet totalLineData)
        {
            return new Row();
        }

        protected override void Prepare()
        {
            // A ConnID that converts to 0 triggers the draw below.
            int intConnID = ConversionHelper.ToInt32((CustomParameters.TryGetItem("ConnID").Value.FormatUnQuoted()));
            string strArtikelnummer = ConversionHelper.ToString((CustomParameters.TryGetItem("Artikelnummer").Value.FormatUnQuoted()));
            int auspraegungID = ConversionHelper.ToInt32((CustomParameters.TryGetItem("AuspraegungID").Value.FormatUnQuoted()));
            string standort = ConversionHelper.ToString((CustomParameters.TryGetItem("Standort").Value.FormatUnQuoted()));

            // When no ID is given, a random one from 1 to 998 is drawn from a shared generator; it can
            // collide with another caller's ID.
            if (intConnID == 0)
                lock (s_connIDRandomLock)
                    intConnID = s_connIDRandom.Next(1, 999);

            DispoPlanVerwendung.PrepareData(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, intConnID, strArtikelnummer, auspraegungID, standort);

            // Writes the ID back, so a drawn 417 is stored as "417" and a given ID is stored
            // unchanged.
            CustomParameters.TryGetItem("ConnID").Value = ConversionHelper.ToString(intConnID);
        }

        protected override void ValidateResult(Renlarex.Shared.RealTimeData.Core.BusinessProcessResult result)
        {
        }
    }
}
