/*
 * Finds the ELBELOR target document (EK or VK) that an MDE document should continue or collect
 * into, sets USER_MdeKommissionierStatus on such target documents, and runs several lookups on
 * ELBELOR and MDE tables. GetZielBelegId picks the strategy from the document type's continuation
 * mode. The collecting modes go through GetZielbelegIdsMde and GetZielbelegIds, which query
 * abaMdeBelege and fall back to abaMdeHistorieBelege, with the SELECT text built by GetSqlQuery.
 * The Soll-document overload of SetKommissionierStatus reuses that lookup for each referenced
 * document and ends in the single-document UPDATE. Every SELECT written here reads with
 * readuncommitted on the client's MainDevice.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using belnetor.Mde;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Data.Devices;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.Mde
{
  public static class BuildAbfData
  {
    /// <summary>
    /// Ermittelt die ZielbelegId. Dabei wird bei normalen Zielbelegen der Zielbeleg vom ersten MdeBeleg genommen und ansonsten ueber MdeZielBelege.
    /// </summary>
    /// <param name="man">Mandant</param>
    /// <param name="belegart">Belegart des MDEs</param>
    /// <param name="referenzBelId">ReferenzbelegId</param>
    /// <param name="mdeBeleg">Nutzt folgende ReferenzIds vom MdeBeleg: ReferenzBelID, ReferenzMachineID, ReferenzSessionID, ReferenzMdeBelID</param>
    /// <returns>KHKVKBelIdGrößer0 || KHKEKBelIdGrößer0 || 0</returns>
    public static int GetZielBelegId(Mandant man, MdeBelegart belegart, int referenzBelId, MdeBeleg mdeBeleg)
    {
      // Any mode not handled below falls through to the final return 0, the same result as Neu.
      switch (belegart.ZielbelegFortsetzenModus)
      {
        case MdeZielbelegFortsetzenModus.Neu:
          return 0;

        case MdeZielbelegFortsetzenModus.Fortsetzen:
          // VK types continue the last Auslieferung, all other types the last Bestellanforderung
          // of the same process or reference document.
          return GetZielbelegIdVorgang(man, mdeBeleg, belegart.IstVKBeleg ? Erfassungsart.ERFASSUNGSART_VERKAUF_AUSLIEFERUNG : Erfassungsart.ERFASSUNGSART_EINKAUF_BESTELLANFORDERUNG);

        case MdeZielbelegFortsetzenModus.Sammeln:
          var zielBelegKeys = GetZielbelegIdsMde(man, belegart, referenzBelId, mdeBeleg);
          if (zielBelegKeys == null || !zielBelegKeys.Any())
            return 0;
          // Only the first key counts; when several targets were collected, the query order
          // decides, and GetSqlQuery sets no ORDER BY.
          return zielBelegKeys.FirstOrDefault().BelIdELBELOR;

        case MdeZielbelegFortsetzenModus.SammelnDatumAbgleich:
          // Sammeln nach gef gleichen Ziel Belege.
          var belegdatum = mdeBeleg.Belegdatum.GetValueOrDefault().Date;
          var zielBelegKeysSammeln = GetZielbelegIdsMde(man, belegart, referenzBelId, mdeBeleg);
          if (zielBelegKeysSammeln == null || !zielBelegKeysSammeln.Any())
            return 0;

          // Without a usable date this mode behaves like Sammeln.
          if (!DateTimeHelper.IsValidDate(belegdatum))
            return zielBelegKeysSammeln.FirstOrDefault().BelIdELBELOR;

          // Every found target is marked. For an MDE date D with targets dated D-1 and D, the
          // first gets ErstellungNächsterTag, the second gets PersonalisiertMitFortsetzen, and the
          // second one's BelID is returned.
          foreach (var keybl in zielBelegKeysSammeln)
          {
            // The table is chosen per key from its Referenztyp, compared via ToUpper; any value
            // other than EK goes to the VK table.
            SetKommissionierStatus(man, keybl.Referenztyp.ToUpper() == "EK" ? Erfassungsart.ERFASSUNGSART_EINKAUF_BESTELLANFORDERUNG : Erfassungsart.ERFASSUNGSART_VERKAUF_AUSLIEFERUNG, keybl.BelIdELBELOR, keybl.Belegdatum.Date != belegdatum.Date ? MdeKommissionierstatus.ErstellungNächsterTag : MdeKommissionierstatus.PersonalisiertMitFortsetzen);
          }

          // If no target shares the date, 0 is returned even though targets from other days exist
          // and were just marked.
          var zielBeleg = zielBelegKeysSammeln.FirstOrDefault(b => b.Belegdatum.Date == belegdatum.Date);
          if (zielBeleg != null)
            return zielBeleg.BelIdELBELOR;

          return 0;
      }

      return 0;
    }

    public static int GetZielbelegIdVorgang(Mandant man, MdeBeleg mdeBeleg, Erfassungsart erfassungsart)
    {
      // A process id takes precedence over the reference document id; LastOrDefault yields the
      // last listed document, or 0 when the list is empty.
      if (mdeBeleg.VorgangID.GetValueOrDefault() > 0)
        return TelrirelVorgangData.GetBelege(man, mdeBeleg.VorgangID.GetValueOrDefault(), erfassungsart, mdeBeleg.Belegkennzeichen).LastOrDefault();

      return AbfBelegDataProvider.GetBelege(man, mdeBeleg.ReferenzBelID.GetValueOrDefault(), erfassungsart, mdeBeleg.Belegkennzeichen).LastOrDefault();
    }

    /// <summary>
    /// The result is a lazy filter over the list that GetZielbelegIds already materialised, so
    /// enumerating it several times does not query again.
    /// </summary>
    private static IEnumerable<MdeZielBelegKey> GetZielbelegIdsMde(Mandant man, MdeBelegart belegart, int referenzBelId, MdeBeleg mdeBeleg)
    {
      // Only processed rows with a positive BelIdELBELOR are queried, and rows without a reference
      // document are dropped.
      var zielBelegKeys = GetZielbelegIds(man, belegart, referenzBelId, mdeBeleg, true).Where(b => b.ReferenzBelId > 0);
      if (zielBelegKeys == null)
        return null;
      return zielBelegKeys;
    }

    /// <summary>
    /// Builds one WHERE clause that serves both the live and the history table. With istVerarbeitet
    /// set, only processed rows that already carry a target id are returned.
    /// </summary>
    public static List<MdeZielBelegKey> GetZielbelegIds(Mandant man, MdeBelegart belegart, int referenzBelId, MdeBeleg mdeBeleg, bool istVerarbeitet)
    {
      var sqlWhere = new StringBuilder("Mandant = @mandant and MdeBelegkennzeichen = @mdeBelegKennzeichen");
      // A reference id of 0 or less means no reference-document filter; @referenzBelId is then
      // still passed but unused.
      if (referenzBelId > 0)
        sqlWhere.Append(" and ReferenzBelID = @referenzBelId");
      sqlWhere.Append(" and IstSollBeleg = 0");
      if (istVerarbeitet)
        sqlWhere.Append(" and IstVerarbeitet = -1 and BelIdELBELOR > 0 ");

      // The reference triple ties the rows to the originating MDE document in both collecting
      // modes and whenever no reference document is given.
      if (belegart.ZielbelegFortsetzenModus == MdeZielbelegFortsetzenModus.Sammeln
          || belegart.ZielbelegFortsetzenModus == MdeZielbelegFortsetzenModus.SammelnDatumAbgleich
          || referenzBelId <= 0)
      {
        sqlWhere.Append(" AND (ReferenzMachineId = @ReferenzMachineId)");
        sqlWhere.Append(" AND (ReferenzSessionId = @ReferenzSessionId)");
        sqlWhere.Append(" AND (ReferenzMdeBelId = @ReferenzMdeBelId)");
      }

      // Anonymous parameter object; its property names are bound to the @ names used in the
      // clause.
      var parameters = new
      {
        mandant = man.Id,
        mdeBelegKennzeichen = mdeBeleg.MdeBelegkennzeichen,
        referenzBelId,
        ReferenzMachineId = mdeBeleg.ReferenzMachineId,
        ReferenzSessionId = mdeBeleg.ReferenzSessionId,
        ReferenzMdeBelId = mdeBeleg.ReferenzMdeBelId
      };

      // Verarbeitete Belege bleiben in der abaMdeBelege stehen,
      // so das normalerweise gleich dann die Ziel Belege gefunden werden.
      var zielBelegKeys = man.MainDevice.Query<MdeZielBelegKey>(GetSqlQuery("abaMdeBelege", sqlWhere.ToString()), parameters);
      // The history table is queried only when the live table returns no rows; the two results are
      // never merged.
      if (zielBelegKeys == null || !zielBelegKeys.Any())
      {
        // Bei Kommissionierung Fortsetzen Modus in allen Mobilen kommt es vor,
        // das teilweise auf sammeln Belege immer wieder neue Defaultbelege erzeugt wurde,
        // nicht kommissionierten Belege vorher mit lösch Button solo entfernt wurden.
        // bzw. nicht fortgesetzten Belege in den MDEs in der 25er Version entstanden sind.
        // so wurden div. verarbeitete Belege in der History erzeugt, was man hiermit nun abfängt.
        zielBelegKeys = man.MainDevice.Query<MdeZielBelegKey>(GetSqlQuery("abaMdeHistorieBelege", sqlWhere.ToString()), parameters);
      }

      // The existence check follows IstEKBeleg: EK types check Bestellanforderung documents, all
      // others Auslieferung documents.
      var erfArt = belegart.IstEKBeleg ? Erfassungsart.ERFASSUNGSART_EINKAUF_BESTELLANFORDERUNG : Erfassungsart.ERFASSUNGSART_VERKAUF_AUSLIEFERUNG;
      if (zielBelegKeys == null)
        return new List<MdeZielBelegKey>();

      // Processed rows survive only if their target document still exists, with one BelegExists
      // call per processed row. Unprocessed rows are kept as they are, and with istVerarbeitet set
      // none reach this point.
      var zielBelK = zielBelegKeys.Where(b => (b.IstVerarbeitet && b.BelIdELBELOR > 0 && BelegData.BelegExists(man, erfArt, b.BelIdELBELOR)) || !b.IstVerarbeitet).ToList();

      return zielBelK;
    }

    public static bool BestellBelegExists(Mandant man, int vorId, Erfassungsart erfassungsart)
    {
      // Any Erfassungsart other than EK Bestellanforderung selects the VK tables; belArt is one of
      // two fixed literals and only changes the table names.
      var belArt = erfassungsart == Erfassungsart.ERFASSUNGSART_EINKAUF_BESTELLANFORDERUNG ? "EK" : "VK";
      // Looks for any document of the process whose document type has GGBestellt = -1 and
      // GGBestelltWirkung = 1.
      var query = $@"select top 1 b.BelID from ELBELOR{belArt}Belege b with (readuncommitted) inner join ELBELOR{belArt}Belegarten ba with (readuncommitted) on ba.Kennzeichen = b.Belegkennzeichen where b.Mandant = @Mandant and b.VorID = @vorId and ba.GGBestellt = -1 and ba.GGBestelltWirkung = 1";
      var belId = man.MainDevice.QueryFirstOrDefault<int>(query, new { Mandant = man.Id, vorId = vorId });
      // QueryFirstOrDefault returns 0 when no row matches, which gives false.
      return belId > 0;
    }

    public static TelrirelBelegPosition GetBestellBeleg(Mandant man, int vorPosId, Erfassungsart erfassungsart)
    {
      var belArt = erfassungsart == Erfassungsart.ERFASSUNGSART_EINKAUF_BESTELLANFORDERUNG ? "EK" : "VK";
      // Matches on the position's VorPosID. Ordering by BelID and BelPosID descending returns the
      // highest-numbered matching document and position, and Referenztyp comes back as the literal
      // EK or VK.
      var query = $@"select distinct top 1 b.BelID, b.VorID, bp.BelPosID, bp.VorPosID, '{belArt}' as Referenztyp, b.Belegjahr, b.Belegnummer  from ELBELOR{belArt}Belege b with (readuncommitted) inner join ELBELOR{belArt}Belegarten ba with (readuncommitted) on ba.Kennzeichen = b.Belegkennzeichen inner join ELBELOR{belArt}BelegePositionen bp with (readuncommitted) on bp.Mandant = b.Mandant and bp.BelID = b.BelID where b.Mandant = @Mandant and bp.VorPosID = @vorPosId and ba.GGBestellt = -1 and ba.GGBestelltWirkung = 1 order by b.BelID desc, bp.BelPosID desc";
      var belPos = man.MainDevice.QueryFirstOrDefault<TelrirelBelegPosition>(query, new { Mandant = man.Id, vorPosId = vorPosId });
      return belPos;
    }

    public static string GetPositionsnummer(Mandant mandant, int belId, int belPosId, Erfassungsart erfassungsart)
    {
      var belArt = erfassungsart == Erfassungsart.ERFASSUNGSART_EINKAUF_BESTELLANFORDERUNG ? "EK" : "VK";
      var query = $@"select bp.Position from ELBELOR{belArt}BelegePositionen bp with (Readuncommitted) where bp.Mandant = @Mandant and bp.BelID = @belId and bp.BelPosID = @belPosId";
      // Returns the Position column of that one position, or null when the position does not
      // exist.
      return mandant.MainDevice.QueryString(query, new { Mandant = mandant.Id, belId = belId, belPosId = belPosId }).FirstOrDefault();
    }

    public static void SetKommissionierStatus(Mandant man, MdeBelegKey mdeBelegKey, MdeKommissionierstatus status)
    {
      // Loads the document from the MDE table on the device's current connection and transaction,
      // then hands it to the document overload, which ignores a null result.
      var mdeBeleg = MdeBelegeData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, mdeBelegKey.SessionID, mdeBelegKey.MachineID, mdeBelegKey.MdeBelID, TableMode.Mde);
      SetKommissionierStatus(man, mdeBeleg, status);
    }

    public static void SetKommissionierStatus(Mandant man, MdeBeleg mdeBeleg, MdeKommissionierstatus status)
    {
      // Only Soll documents are handled; a missing or non-Soll document leaves every status
      // untouched.
      if (mdeBeleg == null || !mdeBeleg.IstSollBeleg)
        return;

      // Writing the Soll document's own key into its reference fields lets the reference-triple
      // filter in GetZielbelegIds find the Ist documents created from it. The passed object is
      // changed in place.
      mdeBeleg.ReferenzMachineId = mdeBeleg.MachineID;
      mdeBeleg.ReferenzSessionId = mdeBeleg.SessionID;
      mdeBeleg.ReferenzMdeBelId = mdeBeleg.MdeBelID;

      var mdeBelegart = MdeBelegartData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), mdeBeleg.MdeBelegkennzeichen);
      // Each distinct referenced document from all position references is looked up separately, so
      // a Soll document covering two orders updates the targets of both.
      var referenzBelIds = mdeBeleg.Positionen
        .SelectMany(b => b.Referenzen)
        .Where(b => b.ReferenzBelID.GetValueOrDefault() > 0)
        .Select(b => b.ReferenzBelID.GetValueOrDefault())
        .Distinct();
      foreach (var referenzBelId in referenzBelIds)
      {
        var zielbelegKeys = GetZielbelegIdsMde(man, mdeBelegart, referenzBelId, mdeBeleg).Where(b => b.BelIdELBELOR > 0);
        // VK types update VK documents, all other types EK documents.
        foreach (var zielbelegKey in zielbelegKeys)
          SetKommissionierStatus(man, mdeBelegart.IstVKBeleg ? Erfassungsart.ERFASSUNGSART_VERKAUF_AUSLIEFERUNG : Erfassungsart.ERFASSUNGSART_EINKAUF_BESTELLANFORDERUNG, zielbelegKey.BelIdELBELOR, status);
      }
    }

    public static void SetKommissionierStatus(Mandant mandant, Erfassungsart erfassungsart, int belId, MdeKommissionierstatus status)
    {
      var belArt = erfassungsart == Erfassungsart.ERFASSUNGSART_EINKAUF_BESTELLANFORDERUNG ? "EK" : "VK";
      var query = $@"update ELBELOR{belArt}Belege set USER_MdeKommissionierStatus = @Status where Mandant = @Mandant and BelID = @belId";
      // The enum is stored as a short; an UPDATE that matches no BelID changes nothing.
      mandant.MainDevice.Execute(query, new { Mandant = mandant.Id, Status = (short)status, belId = belId });
    }

    /// <summary>
    /// Belegdatum is converted to text in style 104 (dd.mm.yyyy) and back, which strips the time,
    /// so rows that differ only in time of day fall into one group; MdeBelID stays in the grouping,
    /// so each MDE document yields its own row.
    /// </summary>
    private static string GetSqlQuery(string table, string clause)
    {
      // Ist verarbeitet wird über max gesetzt, 
      // so das Belege wenn in abaMdeBelege und in der History vorhanden sind als verarbeitet angesehen werden.
      const string parameter = "select distinct MdeBelID, BelIdELBELOR, BelegnummerELBELOR, ReferenzBelId, Referenznummer, Referenztyp, VorgangID, max(IstVerarbeitet) as IstVerarbeitet, CONVERT(datetime, CONVERT(varchar(10), Belegdatum, 104), 104) AS Belegdatum from {0} with (readuncommitted) where {1} group by MdeBelID, BelIdELBELOR, BelegnummerELBELOR, ReferenzBelId, Referenznummer, Referenztyp, VorgangID, CONVERT(datetime, CONVERT(varchar(10), Belegdatum, 104), 104)";
      // The table name and clause are spliced in with string.Format; the only callers pass the two
      // fixed table names and the clause built in GetZielbelegIds.
      var result = string.Format(parameter, table, clause);
      return result;
    }

    /// <summary>
    /// Checks for unprocessed Ist rows (IstSollbeleg = 0, IstVerarbeitet = 0) of a reference
    /// document and type. A key with a MachineID narrows the check to rows referencing that exact
    /// MDE document, while a blank MachineID checks across all devices.
    /// </summary>
    public static bool UnverarbeiteterMdeBelegIstExists(Mandant mandant, MdeBelegKey mdeBelegKey, string referenzTyp)
    {
      var query = "select MdeBelID from abaMdeBelege with (readuncommitted)";
      query += " where Mandant = @manId and ReferenzBelID = @referenzBelId and ReferenzTyp = @referenzTyp and IstSollbeleg = 0 and IstVerarbeitet = 0";
      if (!string.IsNullOrWhiteSpace(mdeBelegKey.MachineID))
        query += " and ReferenzMachineID = @machineId and ReferenzSessionID = @sessionId and ReferenzMdeBelID = @mdeBelId";

      var mdeBelIds = mandant.MainDevice.Query<long>(query, new
      {
        manId = mandant.Id,
        MdeBelId = mdeBelegKey.MdeBelID,
        machineId = mdeBelegKey.MachineID,
        sessionId = mdeBelegKey.SessionID,
        referenzBelId = mdeBelegKey.ReferenzBelId,
        referenzTyp = referenzTyp
      });
      return mdeBelIds.Any();
    }

    /// <summary>
    /// Checks for open Soll documents (IstSollbeleg = -1, IstBearbeitet 0 or null) of VK or
    /// stock-movement types that reference the given document in the header or in any position
    /// reference. The left join keeps header matches for documents without position references.
    /// </summary>
    public static bool UnverarbeiteterMdeBelegSollExists(Mandant mandant, int referenzBelId, string referenzTyp)
    {
      var query = "select distinct abaMdeBelege.MdeBelID";
      query += " from abaMdeBelege with (readuncommitted)";
      query += "  left join abaMdeBelegePositionenReferenz with (readuncommitted)";
      query += "   on abaMdeBelegePositionenReferenz.Mandant = abaMdeBelege.Mandant";
      query += "   and abaMdeBelegePositionenReferenz.MachineID = abaMdeBelege.MachineID";
      query += "   and abaMdeBelegePositionenReferenz.SessionID = abaMdeBelege.SessionID";
      query += "   and abaMdeBelegePositionenReferenz.MdeBelID = abaMdeBelege.MdeBelID";
      query += " where abaMdeBelege.Mandant = @manId and abaMdeBelege.IstSollbeleg = -1 and isnull(abaMdeBelege.IstBearbeitet, 0) = 0";
      query += "  and abaMdeBelege.MdeBelegkennzeichen IN (select Kennzeichen from abaMdeBelegarten where (IstVKBeleg = -1) OR (IstLagerbewegung = -1))";
      query += "  and ((abaMdeBelege.ReferenzBelID = @referenzBelId and abaMdeBelege.ReferenzTyp = @referenzTyp)";
      query += "    or (abaMdeBelegePositionenReferenz.ReferenzBelID = @referenzBelId and abaMdeBelegePositionenReferenz.ReferenzTyp = @referenzTyp))";

      var mdeBelIds = mandant.MainDevice.Query<long>(query, new
      {
        manId = mandant.Id,
        referenzBelId = referenzBelId,
        referenzTyp = referenzTyp
      });
      return mdeBelIds.Any();
    }
  }
}
