/*
 * Reads report metadata from a cache table named USysMetadataCache plus a library version, and
 * label package assignments from abaDruckAppDesignerEinstellungen. Each public method runs at most
 * one Dapper query with ReadUnCommitted hints. Because the version string is spliced into the
 * table name, SqlIdentifier first strips it down to letters, digits and underscores, while all
 * other values go in as parameters. GetAppDesignerReportName and GetAppDesignerReportTitle
 * translate between a report name and its dotted KeyValue. EtikttenPartnerPackages returns the
 * PartnerId, PackageId and GroupName triples that the first EtikettenListeAppDesigner overload
 * combines.
 */
using System.Collections.Generic;
using System.Linq;
using belnetor.Shared.FromSage;
using System.Data;
using Dapper;

namespace belnetor.Shared.Data
{
    public static class DruckAppDesignerData
    {
        /// <summary>
        /// Example: "v7.1-a" becomes "v71a". Null stays null, and string.Format then inserts an
        /// empty string, so the query hits plain USysMetadataCache.
        /// </summary>
        private static string SqlIdentifier(string value)
        {
            if (value == null)
                return null;
            return new string(value.Where(c => char.IsLetterOrDigit(c) || c == '_').ToArray());
        }

        /// <summary>
        /// Treats a dotted input as already being a KeyValue and returns it unchanged. Otherwise it
        /// looks up the KeyValue of that Name among the 'zzz' ReportParts rows. With several
        /// matches, the highest PartnerId wins, then the highest PackageId. With none, the input
        /// comes back.
        /// </summary>
        public static string GetAppDesignerReportName(IDbConnection conn, IDbTransaction trans, string libraryVersion, string report)
        {
            if (report == null || report.Contains('.'))
                return report;

            libraryVersion = SqlIdentifier(libraryVersion);

            const string sql1 = "SELECT top 1 KeyValue FROM USysMetadataCache{0} WITH (ReadUnCommitted) "
             + " WHERE ResourceType = 'ReportParts' and Name = @Report "
             + " AND Language = 'zzz' order by PartnerId desc, PackageId desc";

            var sql = string.Format(sql1, libraryVersion);
            var name = conn.ExecuteScalar<string>(sql, new { Report = report }, trans);

            return name ?? report;
        }
        /// <summary>
        /// Does the reverse of GetAppDesignerReportName: only dotted inputs are looked up, by
        /// KeyValue, with the same ordering. The Title is returned, or the input when no row
        /// matches.
        /// </summary>
        public static string GetAppDesignerReportTitle(IDbConnection conn, IDbTransaction trans, string libraryVersion, string report)
        {
            if (report == null || !report.Contains('.'))
                return report;

            libraryVersion = SqlIdentifier(libraryVersion);

            const string sql1 = "SELECT top 1 Title FROM USysMetadataCache{0} WITH (ReadUnCommitted) "
             + " WHERE ResourceType = 'ReportParts' and KeyValue = @Report "
             + " AND Language = 'zzz' order by PartnerId desc, PackageId desc";

            var sql = string.Format(sql1, libraryVersion);
            var name = conn.ExecuteScalar<string>(sql, new { Report = report }, trans);

            return name ?? report;
        }


        /// <summary>
        /// Returns without a query for an empty package list, because an empty IN () list is
        /// invalid SQL. Each package becomes the string that PartnerId::PackageId::GroupName yields
        /// through ToSqlString, and these are matched against the same concatenation of the row
        /// columns. A non-blank bericht adds an exact Name filter. The parameter is passed either
        /// way and is simply unused when no filter is added.
        /// </summary>
        public static IEnumerable<SysMetadataCacheItem> EtikettenListeAppDesigner(IDbConnection conn, IDbTransaction trans, string libraryVersion, List<SysMetadataCacheItem> packages, string bericht)
        {
            if (packages.Count == 0)
                return new List<SysMetadataCacheItem>();

            libraryVersion = SqlIdentifier(libraryVersion);

            const string sql1 = "SELECT KeyValue, Name, Title FROM USysMetadataCache{0} WITH (ReadUnCommitted) WHERE PartnerId + '::' + PackageId + '::' + GroupName IN ({1}) "
              + " AND ResourceType = 'ReportParts' "
              + " AND Language = 'zzz' ";

            string sql = string.Format(sql1, libraryVersion, string.Join(", ", packages.Select(p => (p.PartnerId + "::" + p.PackageId + "::" + p.GroupName).ToSqlString()).ToArray()));

            if (!string.IsNullOrWhiteSpace(bericht))
                sql += " AND Name = @bericht";

            sql += " ORDER BY Name";

            var dbItems = conn.Query<SysMetadataCacheItem>(sql, new { bericht }, trans);
            return dbItems;
        }

        /// <summary>
        /// The caller supplies any LIKE wildcards in the pattern. Rows with AppendToPartnerId set
        /// are excluded, and only KeyValue and Name are filled, so Title stays null on the results.
        /// </summary>
        public static IEnumerable<SysMetadataCacheItem> EtikettenListeAppDesigner(IDbConnection conn, IDbTransaction trans, string libraryVersion, string berichtLikePattern)
        {
            libraryVersion = SqlIdentifier(libraryVersion);

            const string sql1 = "SELECT KeyValue, Name FROM USysMetadataCache{0} WITH (ReadUnCommitted) WHERE Name Like @bericht "
              + " AND Language = 'zzz' AND ResourceType = 'ReportParts' and AppendToPartnerId is null ";

            string sql = string.Format(sql1, libraryVersion);
            sql += " ORDER BY Name";

            var dbItems = conn.Query<SysMetadataCacheItem>(sql, new { bericht = berichtLikePattern }, trans);
            return dbItems;
        }

        /// <summary>
        /// Needs no library version; it filters by Mandant and EtikettenTyp and applies no
        /// ordering.
        /// </summary>
        public static IEnumerable<SysMetadataCacheItem> EtikttenPartnerPackages(IDbConnection conn, IDbTransaction trans, short manId, short etikettenTyp)
        {
            const string sql1 = "SELECT PartnerId, PackageId, GroupName FROM abaDruckAppDesignerEinstellungen WITH (ReadUnCommitted) WHERE Mandant = @Mandant AND EtikettenTyp = @EtikettenTyp";
            var res = conn.Query<SysMetadataCacheItem>(sql1, new { Mandant = manId, EtikettenTyp = etikettenTyp }, trans);
            return res;
        }

        /// <summary>
        /// Only PartnerId is selected, so the other properties of each result stay null.
        /// </summary>
        public static IEnumerable<SysMetadataCacheItem> ReportPartsPartnerIds(IDbConnection conn, IDbTransaction trans, string libraryVersion)
        {
            libraryVersion = SqlIdentifier(libraryVersion);

            const string sql1 = "SELECT DISTINCT PartnerId FROM USysMetadataCache{0} WITH (ReadUnCommitted) WHERE ResourceType = 'ReportParts' ";

            string sql = string.Format(sql1, libraryVersion);
            sql += " ORDER BY PartnerId";

            var items = conn.Query<SysMetadataCacheItem>(sql, null, trans);
            return items;
        }

        /// <summary>
        /// The subquery is correlated through the outer table name, so a package row is kept only
        /// if its own PartnerId has ReportParts under that PackageId. A blank partnerId returns
        /// every such partner.
        /// </summary>
        public static IEnumerable<SysMetadataCacheItem> ReportPartsPackages(IDbConnection conn, IDbTransaction trans, string libraryVersion, string partnerId)
        {
            libraryVersion = SqlIdentifier(libraryVersion);

            const string sql1 = "SELECT DISTINCT KeyValue, PackageId, PartnerId FROM USysMetadataCache{0} WITH (ReadUnCommitted) WHERE ResourceType = 'Packages'";
            var sql = string.Format(sql1, libraryVersion);

            sql += " AND PackageId IN(SELECT DISTINCT tmp.PackageId FROM USysMetadataCache" + libraryVersion +
                   " tmp WITH (ReadUnCommitted)  WHERE tmp.PartnerId = USysMetadataCache" + libraryVersion + ".PartnerId " +
                   "AND tmp.ResourceType = 'ReportParts')";

            if (!string.IsNullOrWhiteSpace(partnerId))
                sql += " AND PartnerId = @PartnerId ";

            sql += " ORDER BY KeyValue, PackageId, PartnerId";

            var items = conn.Query<SysMetadataCacheItem>(sql, new { PartnerId = partnerId }, trans);
            return items;
        }

        /// <summary>
        /// Blank partnerId or packageId leaves that filter off; both parameters are passed
        /// regardless.
        /// </summary>
        public static IEnumerable<SysMetadataCacheItem> ReportGroups(IDbConnection conn, IDbTransaction trans, string libraryVersion, string partnerId, string packageId)
        {
            libraryVersion = SqlIdentifier(libraryVersion);

            const string sql1 = "SELECT DISTINCT KeyValue, Title, Groupname, PackageId, PartnerId, Name FROM USysMetadataCache{0} " +
              "WITH (ReadUnCommitted) WHERE ResourceType = 'ReportGroups'";

            var sql = string.Format(sql1, libraryVersion);

            if (!string.IsNullOrWhiteSpace(partnerId))
                sql += " AND PartnerId = @PartnerId ";

            if (!string.IsNullOrWhiteSpace(packageId))
                sql += " AND PackageId = @PackageId ";

            sql += " ORDER BY KeyValue, Title, Groupname, PackageId, PartnerId";

            var items = conn.Query<SysMetadataCacheItem>(sql, new { PartnerId = partnerId, PackageId = packageId }, trans);
            return items;
        }

        /// <summary>
        /// Returns every 'zzz' ReportParts row with no further filter.
        /// </summary>
        public static IEnumerable<SysMetadataCacheItem> Reports(IDbConnection conn, IDbTransaction trans, string libraryVersion)
        {
            libraryVersion = SqlIdentifier(libraryVersion);

            const string sql1 = "SELECT DISTINCT KeyValue, Title, Groupname, PackageId, PartnerId, Name FROM USysMetadataCache{0}" +
              " WITH (ReadUnCommitted) WHERE ResourceType = 'ReportParts' AND Language = 'zzz'";

            var sql = string.Format(sql1, libraryVersion);
            sql += " ORDER BY KeyValue, Title, Groupname, PackageId, PartnerId";

            var items = conn.Query<SysMetadataCacheItem>(sql, null, trans);
            return items;
        }
    }

}
