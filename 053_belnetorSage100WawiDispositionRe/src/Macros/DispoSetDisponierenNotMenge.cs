/*
 * Replaces the planning demand with the shortfall quantity NotMenge for the current client's and
 * user's rows in abaDisArtikelStatistikBenutzer. It sets the proposed and ordered quantities to
 * that value rounded up to whole containers and converts the ordered quantity into purchase units.
 * A blank user cancels the macro, and SQL errors become the cancel message.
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
	///<summary>Abbauen von Mindermenge</summary>
    ///<consumes>_Benutzer</consumes>

    public class DispoSetDisponierenNotMenge : MacroProcessBase
    {
        protected override string Name
        {
            get
            {
                return nameof(DispoSetDisponierenNotMenge);
            }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                string benutzer = string.Empty;
                if (parameters.Any(p => p.Name == "_Benutzer")) benutzer = ConversionHelper.ToString(parameters.TryGetItem("_Benutzer")?.Value);
                // A blank or undeclared user stops the macro before the update, so an update is
                // never run without a user filter.
                if (string.IsNullOrWhiteSpace(benutzer)) { cancel = true; cancelMessage = "Kein Benutzer!"; return parameters; }


                // The rounding keeps zero at zero: NotMenge 0 with GebindeBasisME 4 gives floor(3
                // / 4) = 0. NotMenge 1 gives floor(4 / 4) = 1, which rounds up to a full container
                // of 4. IstGeaendert = -1 flags every row the update touches.
                var sql = $"update abaDisArtikelStatistikBenutzer " +
                              $" set Dispobedarf = ab.NotMenge," +
                              $" Dispovorschlag = (floor((ab.NotMenge + ab.GebindeBasisME - 1) / ab.GebindeBasisME)* ab.GebindeBasisME)," +
                              $" Disponieren = (floor((ab.NotMenge + ab.GebindeBasisME - 1) / ab.GebindeBasisME) * ab.GebindeBasisME)," +
                              $" DisponierenEKME = ((floor((ab.NotMenge + ab.GebindeBasisME - 1) / ab.GebindeBasisME) * ab.GebindeBasisME)/ ab.UmrechnungsfaktorEK)," +

                              $" IstGeaendert = -1 " +
                              $" from abaDisArtikelStatistikBenutzer ab" +
                              $" where ab.Mandant = {Mandant.Id} and ab.Benutzer = {benutzer.ToSqlString()}";


                // The update runs on the client's main connection. Its row count is ignored.
                Mandant.MainDevice.GenericConnection.ExecuteNonQuery(sql);
                cancel = false;
                cancelMessage = string.Empty;
            }
            catch (Exception ex)
            {
                cancel = true;
                cancelMessage = ex.Message;
            }
            // The parameters come back untouched, and success or failure is read from cancel and
            // cancelMessage.
            return parameters;
        }

        protected override void Prepare()
        {
        }
    }
}
