/*
 * Prepares a Beleg for the OfficeLine by checking that its period matches its Belegjahr,
 * refreshing quantities of bill-of-material positions of type OptionalZwangsweise, and ordering
 * and numbering its positions after a reference Beleg. The reference positions are read straight
 * from the position table. It also recalculates Menge and MengeVP on article positions. All
 * methods are static and work on a Beleg or BelegPosition passed in. ArrangePositionenByRefBeleg
 * rebuilds beleg.Positionen in place, so unmatched positions that are not articles leave the
 * Beleg.
 */
namespace belnetor.Sage100.Integration.Telrirel.Helper {
  using System.Collections.Generic;
  using System.Linq;
  using belnetor.Sage100.Integration.Data;
  using Renlarex.Core.Tools;
  using Renlarex.OfficeLine.Engine;
  using Renlarex.OfficeLine.Wawi.BelegEngine;
  using Renlarex.OfficeLine.Wawi.Tools;
  using belnetor.Sage100.Integration.Telrirel.Properties;

  public class TelrirelBelegHelper {
    /// <summary>
    /// Returns true only when all five FIBU handles of the Beleg are zero; the Beleg itself is not
    /// changed.
    /// </summary>
    public static bool DeleteBelegFibu(Mandant man, Beleg beleg) {
      if (beleg.FibuHandle == 0
          && beleg.VKFibuHandleWarenbestand == 0
          && beleg.VKFibuHandleWareneinsatz == 0
          && beleg.VKFibuHandleVerrechneteAnzahlung == 0
          && beleg.VKFibuHandleVerrechneteAnzahlungOhneLeistung == 0) {
        return true;
      }

      return false;
    }

    private static void ValidateGeschaeftsjahr(Beleg beleg) {
      // Periode / 1000, converted to short, must equal Belegjahr; otherwise an OfficeLineException
      // is thrown whose message names Belegdatum and Belegjahr.
      if (!((beleg.Periode / 1000).ToInt16() == beleg.Belegjahr)) {
        throw new Renlarex.OfficeLine.Shared.OfficeLineException(string.Format(Resources.ErrBelegdatumX0AusserhalbGeschaeftsjahrX1, beleg.Belegdatum.ToShortDateString(), beleg.Belegjahr));
      }
    }

    public static void Validate(Mandant man, Beleg beleg) {
      // Runs first, so a Beleg outside its year throws before any position quantity is refreshed.
      ValidateGeschaeftsjahr(beleg);

      foreach (BelegPosition pos in beleg.Positionen.Where(p => p.Stuecklistentyp == Stuecklistentyp.OptionalZwangsweise)) {
        pos.RefreshMengeFromStuecklisten(false);
      }
    }

    #region Belege aus TELRIREL mit Referenzbeleg an Belegpositionreferenz neu sortieren

    /// <summary>
    /// One row of the reference Beleg's position table; the property names match the selected
    /// columns so Query can map them.
    /// </summary>
    private class BelegPositionReferenz {
      public short Mandant { get; set; }
      public int BelPosId { get; set; }
      public string Position { get; set; }
      public string Bezeichnung1 { get; set; }
      public string Langtext { get; set; }
      public int Index { get; set; }
      public int PosType { get; set; }
    }

    private static class BelegPositionReferenzData {
      public static IEnumerable<BelegPositionReferenz> Get(Mandant man, Erfassungsart erfassungsart, int belId) {
        // The table name is one of two fixed literals: EK reads the EK table and every other
        // Erfassungsart reads the VK table.
        var table = erfassungsart == Erfassungsart.EK ? "KHKEKBelegePositionen" : "KHKVKBelegePositionen";
        // Reads without shared locks (readuncommitted), so rows not yet committed by other
        // transactions can appear; ordering by Index gives the reference order that
        // ArrangePositionenByRefBeleg follows.
        var sql = "select Mandant, BelPosId, Position, [Index], Bezeichnung1, Langtext, PosType "
                  + $"from {table} with (readuncommitted) "
                  + "where Mandant = @manId and BelId = @belId "
                  + "order by [Index]";
        return man.MainDevice.Query<BelegPositionReferenz>(sql, new { manId = man.Id, belId });
      }
    }

    public static void ArrangePositionenByRefBeleg(Mandant man, Beleg beleg) {
      // Without a reference Beleg the current order is kept and the positions are only renumbered.
      if (beleg.HandleReferenzbeleg == 0) {
        beleg.Renumber();
        return;
      }

      var positionenReferenz = BelegPositionReferenzData.Get(man, beleg.Erfassungsart, beleg.HandleReferenzbeleg);
      // A snapshot of all current positions; the collection is cleared and then refilled from this
      // list in reference order.
      var pendingPositions = beleg.Positionen.ToList();
      beleg.Positionen.Clear();

      foreach (var refPos in positionenReferenz) {
        BelegPosition p = null;
        // Article positions are matched only by the handle from
        // GetHandleReferenzFromUserFieldIfRequired, never by text.
        if (refPos.PosType == (int)Positionstyp.Artikel || refPos.PosType == (int)Positionstyp.Artikelkalkulation) {
          p = pendingPositions.Find(p0 => p0.GetHandleReferenzFromUserFieldIfRequired() == refPos.BelPosId);
        }
        else {
          p = pendingPositions.Find(p0 => (int)p0.Positionstyp == refPos.PosType && p0.HandleReferenz == refPos.BelPosId);
          // In this fallback only the first non-blank field of Position, Bezeichnung1 and Langtext
          // is tried, always with the same Positionstyp; if it finds nothing, the other fields are
          // not tried.
          if (p == null) {
            if (!string.IsNullOrWhiteSpace(refPos.Position)) p = pendingPositions.Find(p0 => (int)p0.Positionstyp == refPos.PosType && p0.Positionsnummer == refPos.Position);
            else if (!string.IsNullOrWhiteSpace(refPos.Bezeichnung1)) p = pendingPositions.Find(p0 => (int)p0.Positionstyp == refPos.PosType && p0.Bezeichnung1 == refPos.Bezeichnung1);
            else if (!string.IsNullOrWhiteSpace(refPos.Langtext)) p = pendingPositions.Find(p0 => (int)p0.Positionstyp == refPos.PosType && p0.Langtext == refPos.Langtext);
          }
        }

        // Reference rows without a match are skipped. Removing each match from pendingPositions
        // keeps one position from being placed twice when two reference rows would match it.
        if (p == null) continue;
        p.Positionsnummer = refPos.Position;
        beleg.Positionen.Add(p);
        pendingPositions.Remove(p);
      }

      var newIndex = 1;
      // The next free number is one above the largest integer part of the reference numbers, using
      // the text before the first '.'. For example, "3.2" and "5" give 3 and 5, so newIndex is 6.
      // With no reference rows, numbering starts at 1.
      if (positionenReferenz.Any())
        newIndex = positionenReferenz.Select(p => p.Position?.IndexOf('.') > 0
                                           ? (p.Position?.Substring(0, p.Position.IndexOf('.'))).ToInt32()
                                           : p.Position.ToInt32())
                                     .Max()
                   + 1;

      // Only unmatched article positions are appended, numbered 6, 7 and so on in the example;
      // unmatched positions of other types are not put back into beleg.Positionen.
      foreach (var p in pendingPositions.Where(p => p.Positionstyp == Positionstyp.Artikel || p.Positionstyp == Positionstyp.Artikelkalkulation)) {
        p.Positionsnummer = newIndex.ToString();
        newIndex++;

        beleg.Positionen.Add(p);
      }
    }

    #endregion

    public static void RecalcMengeVpMenge(Mandant man, Beleg beleg) {
      foreach (var p in beleg.Positionen.Where(b => b.Positionstyp == Positionstyp.Artikel)) {
        // A zero Menge forces USER_MengeVP to 0 before any recalculation.
        if (p.Menge == 0) p.SetUserDefinedProperty("USER_MengeVP", 0);

        // Creates the flag with 0 when it is missing so the read below finds it; a nonzero flag
        // skips the recalculation, as does IstMengeVpManuell.
        if (!p.GARRITIXProperties.ExistParameter("belnetorIgnoreRecalcVpMenge")) p.GARRITIXProperties.IntegerValues["belnetorIgnoreRecalcVpMenge"] = 0;
        var doRecalc = !p.GARRITIXProperties.IntegerValues["belnetorIgnoreRecalcVpMenge"].ToBoolean();
        if (p.IstMengeVpManuell(man)) doRecalc = false;
        if (!doRecalc) continue;

        p.RecalcMenge(man);
      }
    }

    public static void RecalcMengeByMengeVP(Mandant man, BelegPosition position) {
      // Differs from RecalcMengeVpByMenge only in passing false as the second argument of
      // RecalcMenge.
      position.RecalcMenge(man, false);
    }

    public static void RecalcMengeVpByMenge(Mandant man, BelegPosition position) {
      position.RecalcMenge(man);
    }

    public static void RecalcZubehoerMengeVpByMenge(Mandant man, BelegPosition position) {
      // Recalculates every position of the parent Beleg that shares this position's
      // VKUrsprungsHandle, the position itself included.
      foreach (var p in position.Parent.Positionen.Where(p => p.VKUrsprungsHandle == position.VKUrsprungsHandle)) {
        p.RecalcMenge(man);
      }
    }
  }
}
