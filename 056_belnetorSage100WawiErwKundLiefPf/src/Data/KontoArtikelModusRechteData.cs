/*
 * Reads the KontoArtikelModusRechte rows of one mode for the current Mandant, either all of them
 * or only those with a given Aktiv value.
 */
using System.Collections.Generic;

using belnetor.Shared.Data;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;

using belnetor.Sage100.Wawi.ErwKundLiefPflege.Entities;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.Data
{
    public static class KontoArtikelModusRechteData
    {
        #region Constants

        private const string Table = "abaKontoArtikelModusRechte";
        private const string ReadonlyProperties = "Timestamp";
        private const string ItemListByModusClause = "Mandant = @Mandant AND Modus = @Modus";
        private const string ItemListByModusAktivClause = "Mandant = @Mandant AND Modus = @Modus AND Aktiv = @Aktiv";

        private static readonly string SelectListByModusStatement = SqlBuilder.GetSqlSelectString(new KontoArtikelModusRechteItem(),
                                                                                                  Table,
                                                                                                  ItemListByModusClause);
        private static readonly string SelectListByModusAktivStatement = SqlBuilder.GetSqlSelectString(new KontoArtikelModusRechteItem(),
                                                                                                       Table,
                                                                                                       ItemListByModusAktivClause);
        #endregion

        #region Item & ItemList

        /// <summary>
        /// A null aktiv selects with the clause that has no Aktiv condition, so active and inactive
        /// rows both return; otherwise only rows whose Aktiv equals the value come back. One
        /// parameter object serves both statements, and the first one does not use its Aktiv
        /// member.
        /// </summary>
        public static IEnumerable<KontoArtikelModusRechteItem> GetList(Mandant man, short modus, bool? aktiv)
        {
            var dict = new { Mandant = man.Id, Modus = modus, Aktiv = aktiv };
            if (aktiv == null)
                return man.MainDevice.Query<KontoArtikelModusRechteItem>(SelectListByModusStatement, dict);
            else
                return man.MainDevice.Query<KontoArtikelModusRechteItem>(SelectListByModusAktivStatement, dict);
        }
        #endregion
    }
}
