/*
 * Static handlers that re-run condition and price calculations after edits to a document (Beleg)
 * or its selected position. The position handlers fetch the selected position with
 * ErfassungsHelper.GetSelectedBelegPosition and return silently when there is none. They then
 * choose between a full pos.Calculate() and KonditionenManager.CalculatePositionKonditionen,
 * depending on hidden (verdeckte) conditions. The document handlers reinitialize conditions,
 * recalculate, group positions when the document type is set to sort by conditions, and mark the
 * Bag as dirty. The price-origin handlers build a PreisherkunftErfassung for the document or
 * position, or write one back. Every handler logs an exception and rethrows it.
 */
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Konditionen.Data;
using belnetor.Sage100.Wawi.Konditionen.Extensions;
using belnetor.Sage100.Wawi.Konditionen.RealTimeData.Helper;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Linq;


namespace belnetor.Sage100.Wawi.Konditionen.RealTimeData.ServiceCalls
{
  public static class BelegServiceCalls
  {
    /// <summary>
    /// The full recalculation is chosen only when three things hold: USER_KondOriginalPreis differs
    /// from the current Einzelpreis, the position has hidden conditions, and
    /// MustRecalcVerdeckteKonditionen agrees. Example: original 10.00, current 12.00, hidden
    /// conditions that need recalculation leads to pos.Calculate(). If the current price is still
    /// 10.00, CalculatePositionKonditionen is used instead.
    /// </summary>
    public static void PositionEinzelpreisChanged(Mandant man, Beleg beleg)
    {
      try
      {
        var pos = Helper.ErfassungsHelper.GetSelectedBelegPosition(beleg);
        if (pos == null)
                    {
                        return;
        }

        var uuid = pos.Bag.ExistParameter("$uuid") ? pos.Bag.StringValues["$uuid"] : null;

        var mustRecalc = false;

        var kondEinzelpreis = pos.UserProperties["USER_KondOriginalPreis"].Value.ToDecimal();
        if (kondEinzelpreis != pos.Einzelpreis)
        {
                    if (pos.HasVerdeckteKonditionen() && KonditionenManager.MustRecalcVerdeckteKonditionen(pos))
                    {
                        mustRecalc = true;
            // Berechnung ist nachgelagert bei erneutem CalcFull in KonditionenManager.CalculatePositionKonditionen, da Verdeckte Konditionen zu Beginn nicht alle verfügbar sind.
                        // Erneuter Aufruf CalcFull siehe nachgelagert
                    }
                }

        // These two resets and TrySetEinzelPreis run on every call, whether or not the price was
        // changed.
        pos.UserProperties["USER_KondEinzelPreis"].Value = 0;
        pos.GARRITIXProperties.IntegerValues["belnetorRemoveVerdeckteKonditionen"] = -1;

        var changed = pos.TrySetEinzelPreis();

        if (mustRecalc)
        {
          TraceLog.LogVerbose("Verdeckte Konditionen erfordern eine erneute Berechnung");
          pos.Calculate();
                    }
                    else
                    {
                        KonditionenManager.CalculatePositionKonditionen(man, pos);
                    }
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        throw;
      }
    }

    /// <summary>
    /// Works like the unit-price handler but compares USER_KondOriginalRabatt with Rabatt, and here
    /// any hidden condition is enough without asking MustRecalcVerdeckteKonditionen. Example:
    /// original discount 5, current 8, hidden conditions present leads to pos.Calculate(). With no
    /// hidden conditions, CalculatePositionKonditionen is used.
    /// </summary>
    public static void PositionRabattChanged(Mandant man, Beleg beleg)
    {
      try
      {
        var pos = Helper.ErfassungsHelper.GetSelectedBelegPosition(beleg);
        if (pos == null)
                    {
                        return;
        }

        var mustRecalc = false;

        var kondRabatt = pos.UserProperties["USER_KondOriginalRabatt"].Value.ToDecimal();
        if (kondRabatt != pos.Rabatt)
        {
          // Rabatt manuell geändert
          if (pos.HasVerdeckteKonditionen())
                    {
                        mustRecalc = true;
            // Berechnung ist nachgelagert bei erneutem CalcFull in KonditionenManager.CalculatePositionKonditionen, da Verdeckte Konditionen zu Beginn nicht alle verfügbar sind.
                        // Erneuter Aufruf CalcFull siehe nachgelagert
                    }
                }

        var changed = pos.TrySetRabatt();

        if (mustRecalc)
        {
          TraceLog.LogVerbose("Verdeckte Konditionen erfordern eine erneute Berechnung");
          pos.Calculate();
                    }
                    else
                    {
                        KonditionenManager.CalculatePositionKonditionen(man, pos);
                    }
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        throw;
      }
    }

    /// <summary>
    /// There is no comparison with a stored original quantity: any position with hidden conditions
    /// always takes the full pos.Calculate() path.
    /// </summary>
    public static void PositionMengeChanged(Mandant man, Beleg beleg)
    {
      try
      {
        var pos = Helper.ErfassungsHelper.GetSelectedBelegPosition(beleg);
        if (pos == null)
                    {
                        return;
        }

        var mustRecalc = false;

        if (pos.HasVerdeckteKonditionen())
        {
                    mustRecalc = true;
          // Berechnung ist nachgelagert bei erneutem CalcFull in KonditionenManager.CalculatePositionKonditionen, da Verdeckte Konditionen zu Beginn nicht alle verfügbar sind.
                    // Erneuter Aufruf CalcFull siehe nachgelagert
                }

        var changed = true;

        if (mustRecalc)
        {
          TraceLog.LogVerbose("Verdeckte Konditionen erfordern eine erneute Berechnung");
          pos.Calculate();
                    }
                    else
                    {
                        KonditionenManager.CalculatePositionKonditionen(man, pos);
                    }
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        throw;
      }
    }

    /// <summary>
    /// The steps run in a fixed order: reinitialize conditions, calculate including positions,
    /// group if configured, and then calculate again with calcPos false so the document is
    /// recalculated after the regrouping.
    /// </summary>
    public static void BelegReInitKonditionen(Mandant man, Beleg beleg)
    {
      try
      {
        KonditionenManager.ReinitKonditionen(man, beleg);
        beleg.Calculate(true);

        var istKondSortierung = KonditionenData.GetBelartIstKonditionenSortieren(man, beleg.Kennzeichen);
        if (istKondSortierung)
        {
          PosContainer.GroupPositionen(man, beleg);
        }

        beleg.Calculate(calcPos: false);
        beleg.Bag.ShortValues["IsDirty"] = -1;
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        throw;
      }
    }

    /// <summary>
    /// For Produktpreis and ProduktpreisLiefertermin, article, bill-of-materials and variant
    /// positions get their article price refreshed before conditions are reinitialized. Any other
    /// value skips straight to the reinitialization. Unlike BelegReInitKonditionen, there is no
    /// second calculation after grouping.
    /// </summary>
    public static void BelegReInitKonditionenPreisbasis(Mandant man, Beleg beleg, Constants.BasisPreisfindung basispreisfindung)
    {
      try
      {
        switch (basispreisfindung)
        {
          // Artikelverkaufspreis bzw. Artikelproduktpreis
          case Constants.BasisPreisfindung.Produktpreis:
                                        {
              foreach (var pos in from p in beleg.Positionen
                                                     where p.Positionstyp == Positionstyp.Artikel || p.Positionstyp == Positionstyp.Stücklistenartikel || p.Positionstyp == Positionstyp.Variantenartikel
                                                     select p)
              {
                pos.RefreshArtikelpreis();
                beleg.UserProperties["USER_IstPreisbasisLiefertermin"].Value = false;
              }

              break;
            }

          // Artikelverkaufspreis bzw. Artikelproduktpreis, aber zum Liefertermin des Artikels
          case Constants.BasisPreisfindung.ProduktpreisLiefertermin:
                                        {
              foreach (var pos in from p in beleg.Positionen
                                                     where p.Positionstyp == Positionstyp.Artikel || p.Positionstyp == Positionstyp.Stücklistenartikel || p.Positionstyp == Positionstyp.Variantenartikel
                                                     select p)
              {
                // The document date is swapped for the position's delivery date only around the
                // refresh. Each position is thus priced at its own delivery date, and the document
                // gets its original date back afterwards.
                var originalBelegdatum = beleg.Belegdatum;
                beleg.Belegdatum = pos.Liefertermin;
                pos.RefreshArtikelpreis();
                pos.IstEinzelpreisManuell = true;
                beleg.Belegdatum = originalBelegdatum;
                beleg.UserProperties["USER_IstPreisbasisLiefertermin"].Value = true;
              }

              break;
            }
        }

        KonditionenManager.ReinitKonditionen(man, beleg);
        beleg.Calculate(true);

        var istKondSortierung = KonditionenData.GetBelartIstKonditionenSortieren(man, beleg.Kennzeichen);
        if (istKondSortierung)
        {
          PosContainer.GroupPositionen(man, beleg);
        }

        beleg.Bag.ShortValues["IsDirty"] = -1;
      }
      catch (Exception ex)
      {

        TraceLog.LogException(ex);
        throw;
      }
    }

    public static void BelegPreparePreisherkunft(Mandant man, Beleg beleg)
    {
      try
      {
        // The capture object is built from the whole document and stored on it for a later save.
        var pkErfassung = Konditionen.Helper.PreisherkunftHelper.CreatePreisherkunftErfassung(man, beleg);
        beleg.SetPreisherkunft(pkErfassung);
      }
      catch (Exception ex)
      {

        TraceLog.LogException(ex);
        throw;
      }
    }

    public static void PositionPreparePreisherkunft(Mandant man, Beleg beleg)
    {
      try
      {
        var pos = ErfassungsHelper.GetSelectedBelegPosition(beleg);
        if (pos == null)
                    {
                        return;
        }

        // The capture object is built for the selected position only and stored on that position.
        var pkErfassung = Konditionen.Helper.PreisherkunftHelper.CreatePreisherkunftErfassung(man, pos);

        pos.SetPreisherkunft(pkErfassung);
      }
      catch (Exception ex)
      {

        TraceLog.LogException(ex);
        throw;
      }
    }

    /// <summary>
    /// nurPosition decides whether the capture object is read from the selected position or from
    /// the document. In the document case pos stays null and is passed on as null to
    /// ChangesToBeleg. If no capture object is found on the chosen source, the method throws 25020.
    /// </summary>
    public static void SavePreisherkunftToBeleg(Mandant man, Beleg beleg, bool nurPosition)
    {
      try
      {
        Preisherkunft.PreisherkunftErfassung pkErfassung;
        BelegPosition pos = null;
        if (nurPosition)
        {
          pos = ErfassungsHelper.GetSelectedBelegPosition(beleg);
          if (pos == null)
                        {
                            return;
                        }

          pkErfassung = pos.GetPreisherkunft();
        }
        else
        {
          pkErfassung = beleg.GetPreisherkunft();
        }

        if (pkErfassung == null)
        {
          throw new OfficeLineException(25020, string.Format("Preisherkunft aus Erfassung nicht vorhanden."));
        }

        Konditionen.Helper.PreisherkunftHelper.ChangesToBeleg(man, beleg, pos, pkErfassung.PreisherkunftCollection);
      }
      catch (Exception ex)
      {

        TraceLog.LogException(ex);
        throw;
      }
    }

    public static void BelegReInitStaffelkonditionen(Mandant man, Beleg beleg)
    {
      try
      {
        // The instance manager built from the document recalculates the document conditions with
        // false, which may re-evaluate tiered conditions. The static CalculateBeleg then
        // recalculates the document.
        var kondMgr = KonditionenManager.FromBeleg(man, beleg);
        kondMgr.CalculateBelegKonditionen(man, beleg, false); // evtl. Staffelkonditionen neu ermitteln
        KonditionenManager.CalculateBeleg(man, beleg);        // Beleg neu berechnen
        beleg.Bag.ShortValues["IsDirty"] = -1;
      }
      catch (Exception ex)
      {

        TraceLog.LogException(ex);
        throw;
      }
    }

    public static void BelegPreparePositionen(Mandant man, Beleg beleg)
    {
      try
      {
        // Only grouping and the dirty flag are applied here, with no condition or price
        // recalculation.
        var istKondSortierung = KonditionenData.GetBelartIstKonditionenSortieren(man, beleg.Kennzeichen);
        if (istKondSortierung)
        {
          PosContainer.GroupPositionen(man, beleg);
        }

        beleg.Bag.ShortValues["IsDirty"] = -1;
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        throw;
      }
    }
  }
}
