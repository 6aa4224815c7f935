/*
 * Recalculates the quantities of a sales plan from the positions dated before a start date.
 * CalculateAbsatzplan first initializes and reads the Plan for the given plan number. It then
 * clears MengeBasis0 and MengeBasis1 of every position dated after the start date. Finally it
 * overwrites MengeBasis0 of those positions with the matching earlier position's MengeBasis0 times
 * the growth factor. If the plan cannot be initialized or read, its errors are copied into Errors
 * and the run ends before any update; database exceptions are logged and rethrown.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Absatzplanung;

using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Absatzplanung.Tools;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Disposition.BusinessLogic
{
    public class AbsatzplanManager
    {
        private Mandant _mandant;
        private Calendar _calendar;
        /// <summary>
        /// Holds the plan's initialization and read errors; it is created only by the Mandant
        /// constructor, so with the parameterless one Errors stays null.
        /// </summary>
        private ApplicationStateInfo _errors;
        public ApplicationStateInfo Errors => _errors;
        
        public AbsatzplanManager()
        {
        }

        public AbsatzplanManager(Mandant mandant)
        {
            _mandant = mandant;
            _calendar = new CultureInfo("de-DE").Calendar;
            _errors = new ApplicationStateInfo();
        }

        public void CalculateAbsatzplan(int planId, string plannummer, decimal wachstumsfaktor, DateTime datumBeginn)
        {
            try
            {
                var absatzplan = new Plan();

                // Initialize and Read both have to succeed before the plan's PlanHandle and
                // IntervallArt are taken from it for the two updates.
                if (!absatzplan.Initialize(_mandant, plannummer))
                {
                    absatzplan.Errors.CopyTo(_errors);
                    TraceLog.LogError(absatzplan.Errors.GetDescriptionSummary());
                    return;
                }
                if (!absatzplan.Read(plannummer))
                {
                    absatzplan.Errors.CopyTo(_errors);
                    TraceLog.LogError(absatzplan.Errors.GetDescriptionSummary());
                    return;

                }

                // Clearing runs first because the calculation only writes target rows that find a
                // source row; without it, positions with no earlier counterpart would keep their
                // old quantities.
                if (!ResetPlanPositionenMengen(absatzplan, datumBeginn) && absatzplan.Errors.Count > 0)
                    TraceLog.LogError(absatzplan.Errors.GetDescriptionSummary());

                if (!CalculatePlanPositionenMengenn(absatzplan, wachstumsfaktor, datumBeginn ) && absatzplan.Errors.Count > 0)
                    TraceLog.LogError(absatzplan.Errors.GetDescriptionSummary());
            }
            catch (Exception e)
            {
                // Rethrown after logging, so a failed update reaches the caller instead of being
                // reported through Errors.
                TraceLog.LogException(e);
                throw;
            }
        }
        
        private bool ResetPlanPositionenMengen(Plan absatzplan, DateTime datumBeginn)
        {
            try
            {
                // The strict comparison leaves the row dated exactly on the start date untouched,
                // as does the calculation, which takes sources strictly before and targets
                // strictly after that date.
                const string Sql = "UPDATE ELBELORArtikelPlanungPositionen SET MengeBasis0 = 0, MengeBasis1 = 0 WHERE Mandant = @Mandant AND PlanID = @PlanID AND Datum > @Datum";

                var param = new
                {
                    Mandant = _mandant.Id,
                    PlanID = absatzplan.PlanHandle,
                    Datum = datumBeginn
                };
                _mandant.MainDevice.Execute(Sql, param);

                return true;
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
        }

        private bool CalculatePlanPositionenMengenn(Plan absatzplan, decimal wachstumsfaktor, DateTime datumBeginn)
        {
            try
            {
                // Builds an UPDATE … FROM that joins target positions after the start date
                // (posZiel) to source positions before it (posQuelle) of the same mandant, plan,
                // article and variant, both enriched with period numbers from abaDisDatum. With a
                // factor of 1.1, a source quantity of 100 sets the target's MengeBasis0 to 110.
                var Sql = "UPDATE ELBELORArtikelPlanungPositionen "; 
                Sql += " SET MengeBasis0 = posQuelle.MengeBasis0 * @Wachstumsfaktor "; 
                Sql += " From" ;
                Sql += "(Select app.Mandant, app.PlanID, app.PlanPosID, app.Artikelnummer, app.AuspraegungID, app.Datum, app.MengeBasis0, d.Monat, d.Week, d.Tagesnummer " ;                      
                Sql += "      from ELBELORArtikelPlanungPositionen app inner join abaDisDatum d on d.Datum = app.Datum " ; 
                // CAST to date drops the time of day from the start date before the comparison.
                Sql += "      where app.Mandant = @Mandant and app.PlanID = @PlanID and app.Datum > CAST(@Datum AS date)) posZiel " ;    
                Sql += "  inner join" ;
                Sql += "(Select app.Mandant, app.PlanID, app.PlanPosID, app.Artikelnummer, app.AuspraegungID, app.Datum, app.MengeBasis0, d.Monat, d.Week, d.Tagesnummer " ; 
                Sql += "               from ELBELORArtikelPlanungPositionen app inner join abaDisDatum d on d.Datum = app.Datum " ;  
                Sql += "               where app.Mandant = @Mandant and app.PlanID = @PlanID and app.Datum < CAST(@Datum AS date)) posQuelle "; 
                Sql += "              on posQuelle.Mandant = posZiel.Mandant and posQuelle.PlanID = posZiel.PlanID"; 
                Sql += "              and posQuelle.Artikelnummer = posZiel.Artikelnummer and posQuelle.AuspraegungID = posZiel.AuspraegungID";

                // The offsets assume an encoding in abaDisDatum where the year sits above the
                // period number, so subtracting 1000 or 100 selects the same period one year
                // earlier. Any other interval type adds no period condition and joins every source
                // row to every target row of the same article and variant.
                switch(absatzplan.IntervallArt)
                {
                    case IntervallArten.Monat:
                        Sql += " and posQuelle.Monat = posZiel.Monat - 1000"; //Monatsweise gleiche Jahreszahl, Monatsnummer -1
                        break;
                    case IntervallArten.Woche:
                        Sql += " and posQuelle.Week = posZiel.Week - 100"; // Wochenweise gleiche Jahreszahl wochennummer - 1
                        break;
                    case IntervallArten.Tag:
                        Sql += " and posQuelle.Week = posZiel.Week - 100";
                        Sql += " and posQuelle.Tagesnummer = posZiel.Tagesnummer"; //Tageweise gleiche Jahreszahl,Wochennummer -1 gleiche Tagesnummer
                        break;
                }

                // Ties each updated row to its posZiel row by PlanPosID; if the period condition
                // lets several source rows match one target, SQL Server writes the value of only
                // one of them, with no defined choice.
                Sql += " WHERE ELBELORArtikelPlanungPositionen.Mandant = posZiel.Mandant ";
                Sql += " AND ELBELORArtikelPlanungPositionen.PlanID = posZiel.PlanID ";
                Sql += " AND ELBELORArtikelPlanungPositionen.PlanPosID = posZiel.PlanPosID";
                
                var param = new
                {
                    Mandant = _mandant.Id,
                    PlanID = absatzplan.PlanHandle,
                    Wachstumsfaktor = wachstumsfaktor,
                    Datum = datumBeginn
                };
                _mandant.MainDevice.Execute(Sql, param);

                return true;
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
        }
    }
}
