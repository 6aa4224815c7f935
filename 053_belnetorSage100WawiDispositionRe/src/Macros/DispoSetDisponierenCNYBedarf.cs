/*
 * Replaces the planning demand with the previous CNY-period demand for the current client's and
 * user's rows in abaDisArtikelStatistikBenutzer. It then sets the proposed and ordered quantities
 * to that demand rounded up to full containers. It also converts the ordered quantity into
 * purchase units, and all of this happens in one SQL update.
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
    ///<summary>Abbauen von CNY-Bedarf Vorperiode</summary>
    ///<consumes>_Benutzer</consumes>
    public class DispoSetDisponierenCNYBedarf : MacroProcessBase
    {
        protected override string Name
        {
            get
            {
                return nameof(DispoSetDisponierenCNYBedarf);
            }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                string benutzer = string.Empty;
                // An undeclared "_Benutzer" leaves the empty default, so it is treated the same as
                // a blank value.
                if (parameters.Any(p => p.Name == "_Benutzer")) benutzer = ConversionHelper.ToString(parameters.TryGetItem("_Benutzer")?.Value);
                if (string.IsNullOrWhiteSpace(benutzer)) { cancel = true; cancelMessage = "Kein Benutzer!"; return parameters; }

                // A demand that is already a container multiple stays as it is: BedarfCnyPeriode
                // 12 with GebindeBasisME 6 gives floor(17 / 6) = 2, so 12 is written. A demand of
                // 13 gives floor(18 / 6) = 3, so 18 is written. The user value goes through
                // ToSqlString before being placed in the where clause.
                var sql = $"update abaDisArtikelStatistikBenutzer " +
                              $" set Dispobedarf = ab.BedarfCnyPeriode," +
                              $" Dispovorschlag = (floor((ab.BedarfCnyPeriode + ab.GebindeBasisME - 1) / ab.GebindeBasisME)* ab.GebindeBasisME)," +
                              $" Disponieren = (floor((ab.BedarfCnyPeriode + ab.GebindeBasisME - 1) / ab.GebindeBasisME) * ab.GebindeBasisME)," +
                              $" DisponierenEKME = ((floor((ab.BedarfCnyPeriode + ab.GebindeBasisME - 1) / ab.GebindeBasisME) * ab.GebindeBasisME)/ ab.UmrechnungsfaktorEK)," +

                              $" IstGeaendert = -1 " +
                              $" from abaDisArtikelStatistikBenutzer ab" +
                              $" where ab.Mandant = {Mandant.Id} and ab.Benutzer = {benutzer.ToSqlString()}";

                // Executes on the client's main connection. Any database error lands in the catch
                // below instead of reaching the caller.
                Mandant.MainDevice.GenericConnection.ExecuteNonQuery(sql);
                cancel = false;
                cancelMessage = string.Empty;
            }
            catch (Exception ex)
            {
                cancel = true;
                cancelMessage = ex.Message;
            }
            // The parameters are returned as received, and the result travels only through cancel
            // and cancelMessage.
            return parameters;
        }

        protected override void Prepare()
        {
        }
    }
}
