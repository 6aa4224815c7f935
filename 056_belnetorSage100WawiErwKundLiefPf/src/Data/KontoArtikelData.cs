/*
 * Reads and writes rows of the KontoArtikel table and finds the rows that apply to a given set of
 * account and article criteria. SQL for single reads, id-list reads, insert and update is built
 * once in static fields from the KontoArtikelItem shape. The criteria search is assembled per call
 * in GetListIntern. The criteria overloads of GetList (from a BelegPosition, from explicit values,
 * or for duplicate checks through ItemExists) first normalize their inputs and then end in
 * GetListIntern, where every given criterion becomes a condition in which an empty column on the
 * row counts as a wildcard.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using belnetor.Shared.Data;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using belnetor.Sage100.Integration.Entities;

using belnetor.Sage100.Wawi.ErwKundLiefPflege.Entities;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.Data
{
    public static class KontoArtikelData
    {
        #region Constants

        private const string Table = "abaKontoArtikel";
        /// <summary>
        /// ID, Timestamp and Selektivitaet are left out of the generated insert and update column
        /// lists, so this class only ever reads them; that is why Upsert reads Selektivitaet back
        /// after writing.
        /// </summary>
        private const string ReadonlyProperties = "ID, Timestamp, Selektivitaet";
        private const string ItemClause = "ID = @ID";
        private const string ItemListClause = "ID IN @IdList";

        private static readonly string SelectItemStatement = SqlBuilder.GetSqlSelectString(new KontoArtikelItem(), Table, ItemClause);
        private static readonly string SelectListStatement = SqlBuilder.GetSqlSelectString(new KontoArtikelItem(), Table, ItemListClause);
        /// <summary>
        /// The appended SELECT SCOPE_IDENTITY() makes the insert return the identity value created
        /// in the same scope, which Insert stores as the item's Id.
        /// </summary>
        private static readonly string InsertStatement = SqlBuilder.GetSqlInsertString(new KontoArtikelItem(), Table, null, ReadonlyProperties) + "; SELECT SCOPE_IDENTITY();";
        private static readonly string UpdateStatement = SqlBuilder.GetSqlUpdateString(new KontoArtikelItem(), Table, ItemClause, ReadonlyProperties);
        /// <summary>
        /// Correlated subquery giving the delivery country of the address attached to the account
        /// the row names, matched by Mandant, KtoArt and Kto, and NULL when no account matches. It
        /// refers to abaKontoArtikel by name, so it only works embedded in a query on that table.
        /// READUNCOMMITTED lets these lookups read without waiting for locks, at the price of
        /// possibly seeing uncommitted data.
        /// </summary>
        private static readonly string GetLandQuery =
            @"(SELECT ELBELORAdressen.LieferLand
                FROM ELBELORKontokorrent WITH(READUNCOMMITTED)
                    INNER JOIN ELBELORAdressen WITH(READUNCOMMITTED)
                          ON ELBELORAdressen.Mandant = ELBELORKontokorrent.Mandant and ELBELORAdressen.Adresse = ELBELORKontokorrent.Adresse
                WHERE ELBELORKontokorrent.Mandant = abaKontoArtikel.Mandant
                  AND ELBELORKontokorrent.KtoArt = abaKontoArtikel.KtoArt
                  AND ELBELORKontokorrent.Kto = abaKontoArtikel.Kto)";
        /// <summary>
        /// Land group of the row's account country: a group of the same Mandant with SoftwareId 42
        /// that lists that country. TOP 1 without ORDER BY means that, when the country is in
        /// several such groups, only the one the server returns first is compared. Only the
        /// uebersteuert branch of GetListIntern uses it.
        /// </summary>
        private static readonly string GetLandgruppeIdQuery =
            @"(SELECT TOP 1 abaLaendergruppen.LandgruppeId
                FROM abaLaendergruppen WITH(READUNCOMMITTED)
                    INNER JOIN abaLaendergruppenLaender WITH(READUNCOMMITTED)
                        ON abaLaendergruppen.Mandant = abaLaendergruppenLaender.Mandant
                        AND abaLaendergruppen.LandgruppeId = abaLaendergruppenLaender.LandgruppeId
                WHERE abaLaendergruppen.Mandant = abaKontoArtikel.Mandant
                    AND abaLaendergruppen.SoftwareId = 42
                    AND abaLaendergruppenLaender.Land = (" + GetLandQuery + "))";
        /// <summary>
        /// Group of the account the row names, looked up by Mandant, KtoArt and Kto; NULL when the
        /// row names no existing account.
        /// </summary>
        private static readonly string GetKtoGruppe =
            @"(SELECT ELBELORKontokorrent.Gruppe
                FROM ELBELORKontokorrent WITH(READUNCOMMITTED)
                WHERE ELBELORKontokorrent.Mandant = abaKontoArtikel.Mandant
                    AND ELBELORKontokorrent.KtoArt = abaKontoArtikel.KtoArt
                    AND ELBELORKontokorrent.Kto = abaKontoArtikel.Kto)";
        /// <summary>
        /// Article group of the article the row names; NULL when no article with that number exists
        /// for the Mandant.
        /// </summary>
        private static readonly string GetArtikelGruppe =
            @" (SELECT ELBELORArtikel.Artikelgruppe
                FROM ELBELORArtikel WITH(READUNCOMMITTED)
                WHERE abaKontoArtikel.Mandant = ELBELORArtikel.Mandant
                  AND abaKontoArtikel.Artikelnummer = ELBELORArtikel.Artikelnummer)";

        #endregion

        #region Item & ItemList

        /// <summary>
        /// The filter is on ID alone, not on the Mandant; QueryFirstOrDefault yields null when no
        /// row has that ID.
        /// </summary>
        public static KontoArtikelItem GetItem(Mandant man, int id)
        {
            return man.MainDevice.QueryFirstOrDefault<KontoArtikelItem>(SelectItemStatement, new { ID = id });
        }

        public static IEnumerable<KontoArtikelItem> GetList(Mandant man, IList<int> idList)
        {
            return man.MainDevice.Query<KontoArtikelItem>(SelectListStatement, new { IdList = idList });
        }

        #endregion

        #region Manipulation

        /// <summary>
        /// An Id of 0 marks a new item, which is inserted and receives its identity; any other Id
        /// updates the existing row. Afterwards the row is read back to refresh Selektivitaet,
        /// which this class never writes. If no row has the Id, GetItem returns null and reading
        /// Selektivitaet from it throws.
        /// </summary>
        public static void Upsert(Mandant man, KontoArtikelItem item)
        {
            if (item.Id == 0) Insert(man, item);
            else Update(man, item);
            item.Selektivitaet = GetItem(man, item.Id).Selektivitaet;
        }

        public static void Insert(Mandant man, KontoArtikelItem item)
        {
            // ExecuteScalar returns the first column of the first result, which here is the
            // SCOPE_IDENTITY value.
            item.Id = man.MainDevice.ExecuteScalar<Int32>(InsertStatement, item);
        }

        public static void Update(Mandant man, KontoArtikelItem item)
        {
            // The update matches on ID only, so item.Id must already point at the stored row.
            man.MainDevice.Execute(UpdateStatement, item);
        }

        /// <summary>
        /// Duplicate check for an item: true when another active row, excluding the item's own Id,
        /// matches the item's criteria.
        /// </summary>
        public static bool ItemExists(Mandant man, KontoArtikelItem kontoArtikel)
        {
            return ItemExists(man,
                              new int?(kontoArtikel.Id),
                              kontoArtikel.KtoArt,
                              kontoArtikel.Landgruppe,
                              kontoArtikel.Land,
                              kontoArtikel.KtoGruppe,
                              kontoArtikel.Kto,
                              kontoArtikel.ArtikelgruppeVon,
                              kontoArtikel.ArtikelgruppeBis,
                              kontoArtikel.Artikelnummer,
                              kontoArtikel.AuspraegungId,
                              kontoArtikel.Modus,
                              kontoArtikel.DatumVon,
                              kontoArtikel.DatumBis,
                              kontoArtikel.Unbefristet);

        }

        /// <summary>
        /// Searches only active rows and excludes exceptId. Because unbefristet is a plain bool
        /// here, GetListIntern always receives a non-null value and always adds the end-date
        /// condition. The date conditions compare rows against the current server date; datumVon
        /// only decides whether the start check is added.
        /// </summary>
        public static bool ItemExists(Mandant man,
                                      int? exceptId,
                                      string ktoArt,
                                      int? landgruppeId,
                                      string land,
                                      string ktoGruppe,
                                      string kto,
                                      string artikelgruppeVon,
                                      string artikelgruppeBis,
                                      string artikelnummer,
                                      int? auspraegungId,
                                      short modus,
                                      DateTime? datumVon,
                                      DateTime? datumBis,
                                      bool unbefristet)
        {
            var liste = GetList(man,
                                exceptId,
                                ktoArt,
                                landgruppeId,
                                land,
                                ktoGruppe,
                                kto,
                                artikelgruppeVon,
                                artikelgruppeBis,
                                artikelnummer,
                                auspraegungId,
                                modus,
                                datumVon,
                                datumBis,
                                unbefristet,
                                true);
            // Any stops at the first row returned.
            if (liste.Any()) return true;
            else return false;

        }

        /// <summary>
        /// Derives the criteria from the position and its header. Einkauf positions search KtoArt
        /// "K", all others "D". The position's Artikelgruppe is passed as both lower and upper
        /// bound, so only rows whose range contains that group can match.
        /// </summary>
        public static IEnumerable<KontoArtikelItem> GetList(Mandant man, BelegPosition pos)
        {
            string ktoArt = pos.Erfassungsart == Erfassungsart.Einkauf ? "K" : "D",
                ktoGruppe = pos.Parent.Kontogruppe,
                kto = pos.Parent.A0Konto,
                artikelgruppe = pos.Artikelgruppe,
                artikelnummer = pos.Artikelnummer;
            int auspraegungId = pos.AuspraegungsHandle;
            // Only a valid delivery date is passed on, cut to its date part. An invalid one
            // becomes null, and the next overload then adds no date condition at all, because it
            // also passes null for datumVon, datumBis and unbefristet.
            DateTime? liefertermin = pos.Parent.Liefertermin.IsValidDate() ? (DateTime?)pos.Parent.Liefertermin.Date : null;
            string land = pos.Parent.A1Land;
            // The A1 address country wins; A0Land is used when A1Land is null, empty or white
            // space.
            if (string.IsNullOrWhiteSpace(land)) land = pos.Parent.A0Land;
            return GetList(man,
                           ktoArt,
                           land,
                           ktoGruppe,
                           kto,
                           artikelgruppe,
                           artikelgruppe,
                           artikelnummer,
                           auspraegungId,
                           liefertermin);
        }

        /// <summary>
        /// A null landgruppenId is passed on as a null array, any other value as a one-element
        /// array. No delivery date is passed, so datumVon, datumBis and unbefristet decide the date
        /// conditions. uebersteuert is false, so the row's own Landgruppe column is compared.
        /// </summary>
        public static IEnumerable<KontoArtikelItem> GetList(Mandant man,
                                                            int? exceptId,
                                                            string ktoArt,
                                                            int? landgruppenId,
                                                            string land,
                                                            string ktoGruppe,
                                                            string kto,
                                                            string artikelgruppeVon,
                                                            string artikelgruppeBis,
                                                            string artikelnummer,
                                                            int? auspraegungId,
                                                            short? modus,
                                                            DateTime? datumVon,
                                                            DateTime? datumBis,
                                                            bool unbefristet,
                                                            bool? aktiv)
        {
            int[] lg = null;
            if (landgruppenId != null) lg = new int[] { landgruppenId.Value };
            return GetListIntern(man,
                                 exceptId,
                                 ktoArt,
                                 lg,
                                 land,
                                 ktoGruppe,
                                 kto,
                                 artikelgruppeVon,
                                 artikelgruppeBis,
                                 artikelnummer,
                                 auspraegungId,
                                 modus,
                                 datumVon,
                                 datumBis,
                                 unbefristet,
                                 null,
                                 aktiv,
                                 false);
        }

        // Version bei Erfassung
        public static IEnumerable<KontoArtikelItem> GetList(Mandant man,
                                                            string ktoArt,
                                                            string land,
                                                            string ktoGruppe,
                                                            string kto,
                                                            string artikelgruppeVon,
                                                            string artikelgruppeBis,
                                                            string artikelnummer,
                                                            int? auspraegungId,
                                                            DateTime? liefertermin)
        {
            // Collects every land group of SoftwareId 42 that contains the country. A row then
            // matches when its Landgruppe is one of them or empty.
            var laend = LaendergruppenData.GetListByLand(man, land, 42);
            int[] lgList = laend.ToList().Select(p => p.LandgruppeId).ToArray();

            // When only an article number is known, the article is loaded on the device's current
            // connection and transaction, and its group becomes both bounds. If the article is not
            // found, the bounds stay empty and the group-range conditions are skipped.
            if (!string.IsNullOrWhiteSpace(artikelnummer) &&
                string.IsNullOrWhiteSpace(artikelgruppeVon) && string.IsNullOrWhiteSpace(artikelgruppeBis))
            {
                var artikel = ArtikelData.Get(man.MainDevice.RealConnection(),
                                              man.MainDevice.RealTransaction(),
                                              man.Id,
                                              artikelnummer,
                                              true);
                if (artikel != null)
                {
                    artikelgruppeVon = artikel.Artikelgruppe;
                    artikelgruppeBis = artikel.Artikelgruppe;
                }
            }
            // hier muss auch im zweiten Schritt die ktoGruppe abgefragt werden, wenn diese noch nicht aus dem Rumpf der Position kommt
            if (string.IsNullOrWhiteSpace(ktoGruppe) && !String.IsNullOrWhiteSpace(kto))
            {
                // This lookup filters by Mandant, Kto and, when given, KtoArt, so the group of the
                // account type in question is used.
                const string stm = "select Gruppe from ELBELORKontokorrent k with (nolock) where Mandant = @Mandant and Kto = @kto and (KtoArt = @ktoArt or isnull(@ktoArt, '') = '')";
                // A missing account yields null, which leaves ktoGruppe empty and drops both
                // account-group conditions.
                ktoGruppe = man.MainDevice.QueryFirstOrDefault<string>(stm, new { Mandant = man.Id, kto = kto, ktoArt = ktoArt });
            }
            // Runs with no excluded Id, no mode and only active rows. Because a delivery date
            // selects the date branch in GetListIntern, the null datumVon, datumBis and
            // unbefristet have no effect once liefertermin is set.
            return GetListIntern(man,
                                 null,
                                 ktoArt,
                                 lgList,
                                 land,
                                 ktoGruppe,
                                 kto,
                                 artikelgruppeVon,
                                 artikelgruppeBis,
                                 artikelnummer,
                                 auspraegungId,
                                 null,
                                 null,
                                 null,
                                 null,
                                 liefertermin,
                                 true,
                                 false);
        }

        /// <summary>
        /// Builds one WHERE clause from the criteria and returns the Mandant's matching rows. A
        /// null or empty criterion adds no condition. A given criterion accepts rows that equal it
        /// or leave the column empty, so blank columns act as wildcards. Example: ktoArt "D" and
        /// kto "1000" match a row with KtoArt "D" and empty Kto, and a row with both empty, but not
        /// a row with Kto "2000".
        /// </summary>
        internal static IEnumerable<KontoArtikelItem> GetListIntern(Mandant man,
                                                                   int? exceptId,
                                                                   string ktoArt,
                                                                   int[] landgruppenIdList,
                                                                   string land,
                                                                   string ktoGruppe,
                                                                   string kto,
                                                                   string artikelgruppeVon,
                                                                   string artikelgruppeBis,
                                                                   string artikelnummer,
                                                                   int? auspraegungId,
                                                                   short? modus,
                                                                   DateTime? datumVon,
                                                                   DateTime? datumBis,
                                                                   bool? unbefristet,
                                                                   DateTime? liefertermin,
                                                                   bool? aktiv,
                                                                    bool uebersteuert)
        {
            // An invalid delivery date is treated as absent; a valid one is cut to midnight so it
            // compares against rows by day.
            if (!liefertermin.IsValidDate()) liefertermin = null;
            else liefertermin = liefertermin.Value.Date;
            var sb = new StringBuilder();
            sb.Append("Mandant = @Mandant");
            if (exceptId != null) sb.Append(" AND NOT ID = @ExceptID");
            if (!string.IsNullOrEmpty(ktoArt))
                sb.Append(" AND ((KtoArt = @KtoArt) OR (ISNULL(KtoArt, '') = ''))");
            // With uebersteuert, the land group comes from the row's account address through
            // GetLandgruppeIdQuery instead of the row's Landgruppe column, and rows whose account
            // yields no group pass. Without it, rows with Landgruppe NULL or 0 pass. One of the
            // two is appended on every call, so LandgruppenList is always referenced.
            if (uebersteuert)
            {
                sb.Append(" AND ((" + GetLandgruppeIdQuery + " IN  @LandgruppenList) OR (ISNULL((" + GetLandgruppeIdQuery + "), '') = ''))");
            }
            else sb.Append(" AND ((Landgruppe IN  @LandgruppenList ) OR (ISNULL(Landgruppe, 0) = 0))");
            // The country must match twice: in the row's own Land column and in the delivery
            // country of the account the row names, with an empty value passing on either side.
            // Example: "DE" rejects a row with Land "AT", and also a row with empty Land whose
            // account address has delivery country "FR".
            if (!string.IsNullOrEmpty(land))
            {
                sb.Append(" AND ((Land = @Land) OR (ISNULL(Land, '') = ''))");
                sb.Append(" AND ((" + GetLandQuery + " = @Land) OR (ISNULL((" + GetLandQuery + "), '') = ''))");
            }
            // The same double check applies to the account group: the row's KtoGruppe column and
            // the Gruppe of the account the row names.
            if (!string.IsNullOrEmpty(ktoGruppe))
            {
                sb.Append(" AND ((KtoGruppe = @KtoGruppe) OR (ISNULL(KtoGruppe, '') = ''))");
                sb.Append(" AND ((" + GetKtoGruppe + " = @KtoGruppe) OR (ISNULL(" + GetKtoGruppe + " , '') = ''))");
            }
            if (!string.IsNullOrEmpty(kto))
                sb.Append(" AND ((Kto = @Kto) OR (ISNULL(Kto, '') = ''))");
            // The row's ArtikelgruppeVon and ArtikelgruppeBis form a range that must enclose the
            // requested bounds, compared as strings. Example: with "A20" passed as both bounds, a
            // row range "A10" to "A50" matches, but "A30" to "A50" does not.
            if (!string.IsNullOrEmpty(artikelgruppeVon))
                sb.Append(" AND ((ArtikelgruppeVon <= @ArtikelgruppeVon) OR (ISNULL(ArtikelgruppeVon, '') = ''))");
            if (!string.IsNullOrEmpty(artikelgruppeBis))
                sb.Append(" AND ((ArtikelgruppeBis >= @ArtikelgruppeBis) OR (ISNULL(ArtikelgruppeBis, '') = ''))");

            // Outside uebersteuert, the article the row names must also belong to a group inside
            // the requested bounds. Rows without a matching article, or whose article has no
            // group, pass.
            if (!uebersteuert)
            {
                if (!string.IsNullOrEmpty(artikelgruppeVon))
                {
                    sb.Append("AND ((" + GetArtikelGruppe + " >= @ArtikelgruppeVon) OR (ISNULL(" + GetArtikelGruppe + ", '') = ''))");
                }
                if (!string.IsNullOrEmpty(artikelgruppeBis))
                {
                    sb.Append("AND ((" + GetArtikelGruppe + " <= @ArtikelgruppeBis) OR (ISNULL(" + GetArtikelGruppe + ", '') = ''))");

                }
            }

            // The variant is only compared together with an article number, and a row
            // AuspraegungID of NULL or 0 matches every variant. GetList for a BelegPosition passes
            // the handle as an int, so it is never null there; a handle of 0 then admits only rows
            // with NULL or 0.
            if (!string.IsNullOrEmpty(artikelnummer))
            {
                sb.Append(" AND ((Artikelnummer = @Artikelnummer) OR (ISNULL(Artikelnummer, '') = ''))");
                if (auspraegungId != null)
                    sb.Append(" AND ((AuspraegungID = @AuspraegungID) OR (ISNULL(AuspraegungID, 0) = 0))");
            }
            // Modus has no wildcard: when given, only rows with exactly that mode pass.
            if (modus != null)
                sb.Append(" AND Modus = @Modus");
            // A delivery date takes precedence; datumVon, datumBis and unbefristet are then not
            // looked at.
            if (liefertermin != null)
            {
                if (liefertermin != null && liefertermin.IsValidDate())
                {
                    // aktuelle Vorgabe: sowohl im ersten als auch beim letzten Datum die nicht vorhandenen Werte als letzten Termin setzen,
                    // das ist für den Vergleich Liefertermin <= unbefristet ohne Wert bei beiden natürlich kontraproduktiv, aber entspricht der aktuellen Anforderung
                    sb.Append(" AND (isnull(DatumVon, @Liefertermin) <= @Liefertermin) " +
                        " AND (CASE isnull(Unbefristet, 0) when 0 then isnull(DatumBis, @Liefertermin) else @Liefertermin end >= @Liefertermin)");
                }
            }
            else
            {
                // Without a delivery date, the row's validity is checked against the server's
                // current date. datumVon, datumBis and unbefristet only decide whether each check
                // is added; their values are never compared. Example: an unbefristet of either
                // true or false adds the end check, which passes rows with Unbefristet set, or
                // with DatumBis empty or not before now.
                if (datumVon != null && datumVon.IsValidDate())
                    sb.Append(" AND (isnull(DatumVon, GetDate()) <= GetDate())");
                if ((datumBis != null && datumBis.IsValidDate()) ||
                    unbefristet != null)
                {
                    sb.Append(" AND (CASE isnull(Unbefristet, 0) when 0 then isnull(DatumBis, GetDate()) else GetDate() end >= GetDate())");
                }
            }
            // With aktiv null, active and inactive rows both come back.
            if (aktiv != null)
                sb.Append(" AND Aktiv = @Aktiv");
            // The parameter object carries every value, including ones the built clause does not
            // reference; Modus is widened to int? for it.
            var stm = SqlBuilder.GetSqlSelectString(new KontoArtikelItem(), Table, sb.ToString(), null, false);
            return man.MainDevice.Query<KontoArtikelItem>(stm,
                                                          new
                                                          {
                                                              Mandant = man.Id,
                                                              ExceptId = exceptId,
                                                              KtoArt = ktoArt,
                                                              LandgruppenList = landgruppenIdList,
                                                              Land = land,
                                                              KtoGruppe = ktoGruppe,
                                                              Kto = kto,
                                                              ArtikelgruppeVon = artikelgruppeVon,
                                                              ArtikelgruppeBis = artikelgruppeBis,
                                                              Artikelnummer = artikelnummer,
                                                              AuspraegungId = auspraegungId,
                                                              Modus = modus == null ? null : (int?)modus,
                                                              DatumVon = datumVon,
                                                              DatumBis = datumBis,
                                                              Unbefristet = unbefristet,
                                                              Liefertermin = liefertermin,
                                                              Aktiv = aktiv
                                                          });
        }
        #endregion
    }
}
