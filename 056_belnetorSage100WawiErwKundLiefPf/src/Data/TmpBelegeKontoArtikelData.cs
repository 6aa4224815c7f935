/*
 * Stores and reads account-article validation results in abaTmpBelegeKontoArtikel through
 * GenericDeviceDapper on the Mandant's main device. All SQL strings are generated once by
 * SqlBuilder from KontoArtikelValidationResult, when the static fields are first initialised. Rows
 * are grouped by ErfassungsID and count as open while IstBeendet is 0. Upsert adds or updates
 * single results. SetBeendet closes all open rows of one ErfassungsID, and after that the
 * open-only list no longer returns them.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Entities;
using Renlarex.OfficeLine.Engine;
using System.Collections.Generic;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.Data
{
    public static class TmpBelegeKontoArtikelData
    {
        private const string Table = "abaTmpBelegeKontoArtikel";
        /// <summary>
        /// ID and Timestamp are passed to the insert and update builders as the read-only columns.
        /// </summary>
        private const string ReadonlyProperties = "ID, Timestamp";
        private const string ItemClause = "ID = @ID";
        private const string ItemListClause = "ID IN @IdList";
        /// <summary>
        /// SetBeendetClause and ErfassungsIdClause have the same text. Both cover only rows still
        /// at IstBeendet = 0.
        /// </summary>
        private const string SetBeendetClause = "Mandant = @Mandant AND ErfassungsID = @ErfassungsID AND IstBeendet = 0";
        private const string ErfassungsIdClause = "Mandant = @Mandant AND ErfassungsID = @ErfassungsID AND IstBeendet = 0";
        private const string ErfassungsIdBeendetClause = "Mandant = @Mandant AND ErfassungsID = @ErfassungsID AND IstBeendet = @IstBeendet";
        #region * SQL Statements

        private static readonly string SelectItemStatement = SqlBuilder.GetSqlSelectString(new KontoArtikelValidationResult(), Table, ItemClause, null, false);
        private static readonly string SelectListStatement = SqlBuilder.GetSqlSelectString(new KontoArtikelValidationResult(), Table, ItemListClause, null, false);
        private static readonly string SelectListErfassungsIdStatement = SqlBuilder.GetSqlSelectString(new KontoArtikelValidationResult(), Table, ErfassungsIdClause, null, false);
        private static readonly string SelectListErfassungsIdBeendetStatement = SqlBuilder.GetSqlSelectString(new KontoArtikelValidationResult(), Table, ErfassungsIdBeendetClause, null, false);

        /// <summary>
        /// SCOPE_IDENTITY() returns the identity created by this insert in the same scope. Insert
        /// reads it back as the new Id.
        /// </summary>
        private static readonly string InsertStatement = SqlBuilder.GetSqlInsertString(new KontoArtikelValidationResult(), Table, null, ReadonlyProperties, false) + "; SELECT SCOPE_IDENTITY();";
        private static readonly string UpdateStatement = SqlBuilder.GetSqlUpdateString(new KontoArtikelValidationResult(), Table, ItemClause, ReadonlyProperties, false);

        /// <summary>
        /// Closing writes -1. The open-row filters test IstBeendet = 0, so to them a closed row is
        /// simply no longer 0.
        /// </summary>
        private static readonly string UpdateBeendetStatement = "UPDATE " + Table + " SET IstBeendet = -1 WHERE " + SetBeendetClause;

        #endregion

        public static KontoArtikelValidationResult GetItem(Mandant man, int id)
        {
            dynamic parameters = new { ID = id};

            // With no row for this ID, QueryFirstOrDefault yields the default, null.
            return GenericDeviceDapper.QueryFirstOrDefault<KontoArtikelValidationResult>(man.MainDevice, SelectItemStatement, parameters);
        }

        public static IEnumerable<KontoArtikelValidationResult> GetList(Mandant man, IList<int> idList)
        {
            dynamic parameters = new { IdList = idList };

            return GenericDeviceDapper.Query<KontoArtikelValidationResult>(man.MainDevice, SelectListStatement, parameters, true);
        }

        public static IEnumerable<KontoArtikelValidationResult> GetList(Mandant man, int erfassungsId, bool? istBeendet)
        {
            // null means open rows only. true or false is bound to @IstBeendet and compared
            // directly.
            if (istBeendet == null)
            {
                dynamic parameters = new
                {
                    Mandant = man.Id,
                    ErfassungsId = erfassungsId
                };

                return GenericDeviceDapper.Query<KontoArtikelValidationResult>(man.MainDevice, SelectListErfassungsIdStatement, parameters, true);
            }
            else
            {
                dynamic parameters = new
                {
                    Mandant = man.Id,
                    ErfassungsId = erfassungsId,
                    IstBeendet = istBeendet
                };
                return GenericDeviceDapper.Query<KontoArtikelValidationResult>(man.MainDevice, SelectListErfassungsIdBeendetStatement, parameters, true);
            }
        }

        public static void Upsert(Mandant man, KontoArtikelValidationResult item)
        {
            // Id 0 marks an item that has never been stored. Insert then sets item.Id, so a second
            // Upsert of the same object becomes an Update.
            if (item.Id == 0)
                Insert(man, item);
            else
                Update(man, item);
        }

        private static void Insert(Mandant man, KontoArtikelValidationResult item)
        {
            item.Id = GenericDeviceDapper.ExecuteScalar<int>(man.MainDevice, InsertStatement, item);
        }

        private static void Update(Mandant man, KontoArtikelValidationResult item)
        {
            GenericDeviceDapper.Execute(man.MainDevice, UpdateStatement, item);
        }

        public static void SetBeendet(Mandant man, int erfassungsId)
        {
            dynamic parameters = new
            {
                Mandant = man.Id,
                ErfassungsId = erfassungsId
            };

            // Affects every open row of this ErfassungsID in this Mandant. Calling it again
            // changes nothing, because no row of that ErfassungsID is still at 0.
            GenericDeviceDapper.Execute(man.MainDevice, UpdateBeendetStatement, parameters);
        }
    }
}
