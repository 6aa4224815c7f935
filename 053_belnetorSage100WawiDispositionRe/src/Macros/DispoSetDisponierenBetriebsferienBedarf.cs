/*
 * Sets the planning demand to the holiday-period demand for every row of
 * abaDisArtikelStatistikBenutzer that belongs to the current client and the given user. From that
 * demand it derives the proposed and ordered quantities, rounded up to whole containers, and the
 * ordered quantity in purchase units. All of this runs as one SQL update.
 */
using System;
using System.Linq;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using belnetor.Sage100.Wawi.Disposition.BusinessProcess;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.Macros
{
	///<summary>Abbauen von Bedarf aus Betriebsferien</summary>
	///<consumes>_Benutzer</consumes>
	public class DispoSetDisponierenBetriebsferienBedarf : MacroProcessBase
  {
		protected override string Name {
			get {
				return nameof(DispoSetDisponierenBetriebsferienBedarf);
			}
		}

		protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
		{
            try 
            {
                string benutzer = string.Empty;
                if (parameters.Any(p => p.Name == "_Benutzer")) benutzer = ConversionHelper.ToString(parameters.TryGetItem("_Benutzer")?.Value);
                // The user is the only filter besides the client, so a missing or blank
                // "_Benutzer" cancels before any database access.
                if (string.IsNullOrWhiteSpace(benutzer)){ cancel = true; cancelMessage = "Kein Benutzer!"; return parameters; }


                // floor((x + G - 1) / G) * G rounds x up to the next multiple of GebindeBasisME.
                // With BedarfBetriebsferien 25 and GebindeBasisME 10, floor(34 / 10) = 3, so 30 is
                // written. With UmrechnungsfaktorEK 5, DisponierenEKME becomes 6. IstGeaendert =
                // -1 marks each updated row as changed.
                var sql = $"update abaDisArtikelStatistikBenutzer " +
                              $" set Dispobedarf = ab.BedarfBetriebsferien," +
                              $" Dispovorschlag = (floor((ab.BedarfBetriebsferien + ab.GebindeBasisME - 1) / ab.GebindeBasisME)* ab.GebindeBasisME),"+
							  $" Disponieren = (floor((ab.BedarfBetriebsferien + ab.GebindeBasisME - 1) / ab.GebindeBasisME) * ab.GebindeBasisME)," +
							  $" DisponierenEKME = ((floor((ab.BedarfBetriebsferien + ab.GebindeBasisME - 1) / ab.GebindeBasisME) * ab.GebindeBasisME)/ ab.UmrechnungsfaktorEK)," +

							  $" IstGeaendert = -1 " +
                              $" from abaDisArtikelStatistikBenutzer ab" +
                              $" where ab.Mandant = {Mandant.Id} and ab.Benutzer = {benutzer.ToSqlString()}";


                // Runs on the client's main connection, and the affected row count is not read.
                Mandant.MainDevice.GenericConnection.ExecuteNonQuery(sql);
                cancel = false;
                cancelMessage = string.Empty;
            }
            catch (Exception ex)
            {
                cancel = true;
                cancelMessage = ex.Message;
            }
            // The parameters go back unchanged on success and failure alike, so callers learn the
            // outcome only from cancel and cancelMessage.
            return parameters;
        }

        protected override void Prepare()
        {
        }
    }
}
