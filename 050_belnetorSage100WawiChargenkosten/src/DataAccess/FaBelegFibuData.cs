/*
 * Reads and writes the finance-posting rows kept per production order, article, variant, batch and
 * cost type in the abaPPSFaBelegeFibu table. The SQL text is built once into static fields from
 * the FaBelegFibu shape and three WHERE clauses of growing precision: order, order plus batch, and
 * order plus batch plus cost type. Inserts take the new booking of each batch cost and store its
 * error summary with it. Error updates later rewrite only the Fehler column of bookings already
 * processed. Every statement runs on the client's main device.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Chargenkosten.Configuration;
using belnetor.Sage100.Wawi.Chargenkosten.Entities;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.Chargenkosten.DataAccess
{
    public static class FaBelegFibuData
    {
        private const string Table = "abaPPSFaBelegeFibu";

        #region Statements
        private static readonly string InsertStatement = SqlBuilder.GetSqlInsertString(new FaBelegFibu(), Table);
        private static readonly string SelectStatementFaCharge = SqlBuilder.GetSqlSelectString(new FaBelegFibu(),
            Table,
            clause: ClauseFaCharge
            );
        private static readonly string SelectStatement = SqlBuilder.GetSqlSelectString(new FaBelegFibu(),
            Table,
            clause: Clause
            );
        /// <summary>
        /// Identifies every row of one batch on one order; Clause extends it with the cost type so
        /// that it matches at most one booking per cost type.
        /// </summary>
        private const string ClauseFaCharge = "Mandant = @Mandant AND FaBelId = @FaBelId AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND Charge = @Charge";
        private const string Clause = ClauseFaCharge + " AND KostenType = @KostenType";
        /// <summary>
        /// Only order-level deletion exists, so all bookings of an order are removed together,
        /// whatever their batch or cost type.
        /// </summary>
        private static readonly string DeleteStatementFa = $"DELETE FROM {Table} WHERE {ClauseFa}";
        private const string ClauseFa = "Mandant = @Mandant AND FaBelId = @FaBelId";
        #endregion


        /// <summary>
        /// Returns the single booking for one cost type of a batch, or null when none is stored;
        /// the enum value is bound as the KostenType parameter.
        /// </summary>
        public static FaBelegFibu Get(Mandant man, int faBelId, string artikel, int auspraegungId, string charge, ChargenkostenEnum.KostenType kostenType)
        {
            var sql = SelectStatement;
            var parameters = new { Mandant = man.Id, FaBelId = faBelId, Artikelnummer = artikel, AuspraegungId = auspraegungId, Charge = charge, KostenType = kostenType };
            return GenericDeviceDapper.QueryFirstOrDefault<FaBelegFibu>(man.MainDevice, sql, parameters);
        }
        /// <summary>
        /// Returns every stored booking of the batch across all cost types, an empty list when
        /// there are none; the caller matches them to cost entries by KostenType.
        /// </summary>
        public static IList<FaBelegFibu> GetList(Mandant man, int faBelId, string artikel, int auspraegungId, string charge)
        {
            var sql = SelectStatementFaCharge;
            var parameters = new { Mandant = man.Id, FaBelId = faBelId, Artikelnummer = artikel, AuspraegungId = auspraegungId, Charge = charge };
            return GenericDeviceDapper.Query<FaBelegFibu>(man.MainDevice, sql, parameters).ToList();
        }

        /// <summary>
        /// Walks each batch and stores the new bookings of its cost entries; an empty list inserts
        /// nothing.
        /// </summary>
        public static void Insert(Mandant man, IList<FaCharge> chargen)
        {
            foreach (var ch in chargen)
                Insert(man, ch);
        }

        /// <summary>
        /// Cost entries without a BuchungNew are skipped, so only costs that got a new booking
        /// produce a row.
        /// </summary>
        static void Insert(Mandant man, FaCharge charge)
        {
            foreach(var kostenType in charge.ChargeKosten.Where(c=> c.BuchungNew != null))
            {
                var buchung = kostenType.BuchungNew;
                // The error summary is copied into Fehler before the insert so that the stored row
                // carries the errors known at this point.
                buchung.Fehler = buchung.Errors.GetDescriptionSummary();
                Insert(man, buchung);
            }
        }
        public static void Insert(Mandant man, FaBelegFibu item)
        {
            var sql = InsertStatement;
            GenericDeviceDapper.Execute(man.MainDevice, sql, item);
        }
        public static void Delete(Mandant man, int faBelId)
        {
            var sql = DeleteStatementFa;
            var parameters = new { Mandant = man.Id, FaBelId = faBelId };
            GenericDeviceDapper.Execute(man.MainDevice, sql, parameters);
        }

        /// <summary>
        /// Touches only cost entries that already have a processed booking, which the loader
        /// attaches from stored rows; entries without one are left alone.
        /// </summary>
        public static void UpdateErrors(Mandant man, IList<FaCharge> chargen)
        {
            foreach (var ch in chargen)
            {
                foreach (var cost in ch.ChargeKosten)
                {
                    if (cost.BuchungProcessed != null)
                    {
                        UpdateErrors(man, cost.BuchungProcessed);
                    }
                }
            }

        }
        public static void UpdateErrors(Mandant man, FaBelegFibu belFibu)
        {
            // Matches on the full key including KostenType, so each call rewrites the Fehler text
            // of at most one row per key.
            var sql = $"UPDATE {Table} SET Fehler = @Fehler WHERE {Clause}";
            var parameters = new { 
                belFibu.Mandant,
                belFibu.FaBelId, 
                belFibu.Artikelnummer,
                belFibu.AuspraegungId,
                belFibu.Charge, 
                belFibu.KostenType, 
                Fehler = belFibu.Errors.GetDescriptionSummary()
            };
            GenericDeviceDapper.Execute(man.MainDevice, sql, parameters);
        }
    }
}
