/*
 * Calculates sales conditions (Konditionen) for a Beleg and its positions and writes the results
 * into position prices, RabattBetrag and user fields. FromBeleg creates one manager per document,
 * caches it in the document's GarritixProperties and loads the master list, KonditionenStamm;
 * CalculateBelegKonditionen uses that list to attach tier (Staffel) conditions across all delivery
 * positions. Per position, CalculatePositionKonditionen fetches the list lazily through
 * GetKonditionen, applies Verdeckt conditions, then a Sonderpreis, then computes the remaining
 * conditions level by level. CalculateBeleg adds the position amounts to RabattBetrag and
 * recalculates the document. Successor documents load their conditions from the referenced
 * position instead of the master data, and integer flags in GarritixProperties stop nested calls
 * from recursing.
 */
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Basic;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

using belnetor.Sage100.Wawi.Konditionen.Data;
using belnetor.Sage100.Wawi.Konditionen.Entities;

using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.Tools;

using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;

using Renlarex.OfficeLine.Data.Devices.Main;
using Renlarex.Core.Tools;
using belnetor.Sage100.Wawi.Konditionen.Extensions;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Pelriro.Buchungsautomat;
using belnetor.Sage100.Integration.Telrirel;

namespace belnetor.Sage100.Wawi.Konditionen
{
  /// <summary>
  /// Only the master list lives on the instance; the static methods work on lists kept on the
  /// document and positions through SetKonditionen and GetKonditionen.
  /// </summary>
  public class KonditionenManager
  {
    #region Properties

    /// <summary>
    /// Set by FromBeleg, which falls back to an empty list, and read without a null check by
    /// ApplyStaffelKonditionen.
    /// </summary>
    private List<KonditionItem> _konditionenStamm;
    public List<KonditionItem> KonditionenStamm
    {
      get { return _konditionenStamm; }
      set { _konditionenStamm = value; }
    }

    #endregion

    #region Construction and disposal

    public KonditionenManager()
    {
    }

    #endregion


    /// <summary>
    /// Works in three passes over the article and service positions: it saves the original price
    /// state and clears each Staffel list, attaches every tier condition whose threshold the
    /// matching positions reach together, and then recalculates each position.
    /// </summary>
    private void ApplyStaffelKonditionen(Mandant man, Beleg beleg)
    {
      IEnumerable<KonditionItem> staffelkonditionen = KonditionenStamm.Where(k => k.IsSortimentStaffelKondition);
      List<BelegPosition> lieferpositionen = beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel || p.Positionstyp == Positionstyp.Serviceartikel).ToList();
      lieferpositionen.ForEach(p =>
      {
        // The stored original price is replaced when the price has changed while no Staffel price
        // is active, or whenever the price is not manual. Example: stored 10, Einzelpreis 12, no
        // Staffel price, so 12 is stored.
        if ((p.UserProperties["USER_KondOriginalPreis"].Value.ToDecimal() != p.Einzelpreis && p.StaffelKonditionEinzelpreis() == null) || p.IstEinzelpreisManuell == false)
          p.UserProperties["USER_KondOriginalPreis"].Value = p.Einzelpreis;

        if ((p.UserProperties["USER_KondOriginalRabatt"].Value.ToDecimal() != p.Rabatt && p.StaffelKonditionRabatt() == null) || p.IstEinzelpreisManuell == false)
          p.UserProperties["USER_KondOriginalRabatt"].Value = p.Rabatt;

        // Once a manual flag is stored it is kept while the position stays manual; a non-manual
        // position always resets it to false.
        if (p.UserProperties["USER_KondOriginalPreisManuell"].Value.ToDBBoolean() == 0 || p.IstEinzelpreisManuell == false)
          p.UserProperties["USER_KondOriginalPreisManuell"].Value = p.IstEinzelpreisManuell;

        // Clearing first means a condition whose threshold is no longer reached drops off the
        // position in the passes below.
        p.StaffelKonditionen().Clear();
      });

      // Neu staffelkonditionen anwenden
      foreach (KonditionItem kond in staffelkonditionen)
      {
        // An empty or blank field on a condition article row uses the position's own value as the
        // pattern, so that field does not narrow the match. A position qualifies when any row
        // matches on all four levels.
        List<BelegPosition> poslist = lieferpositionen.Where(p => kond.KonditionArtikelList.Exists(ka =>
          ((new Wildcard(!String.IsNullOrWhiteSpace(ConversionHelper.ToString(ka.Hauptartikelgruppe)) ? ConversionHelper.ToString(ka.Hauptartikelgruppe) : p.Hauptartikelgruppe)).IsMatch(p.Hauptartikelgruppe))
          && ((new Wildcard(!String.IsNullOrWhiteSpace(ConversionHelper.ToString(ka.Vaterartikelgruppe)) ? ConversionHelper.ToString(ka.Vaterartikelgruppe) : p.Vaterartikelgruppe)).IsMatch(p.Vaterartikelgruppe))
          && ((new Wildcard(!String.IsNullOrWhiteSpace(ConversionHelper.ToString(ka.Artikelgruppe)) ? ConversionHelper.ToString(ka.Artikelgruppe) : p.Artikelgruppe)).IsMatch(p.Artikelgruppe))
          && ((new Wildcard(!String.IsNullOrWhiteSpace(ConversionHelper.ToString(ka.Artikelnummer)) ? ConversionHelper.ToString(ka.Artikelnummer) : p.Artikelnummer)).IsMatch(p.Artikelnummer))))
          .ToList();
        if (poslist.Any() == false)
          continue;
        
        // Quantities are truncated to DezimalstellenPreis decimals, for example 2 decimals gives
        // 100 and 3.4567 becomes 3.45; a null count gives 1, which means whole units.
        decimal faktor = (decimal)Math.Pow(10, kond.DezimalstellenPreis ?? 0);

        // The threshold is compared with the quantity summed over all matching positions in the
        // document. Example: StaffelMenge 10 and quantities 4 and 7 give 11, so both positions
        // receive the condition. A StaffelME outside the three units skips no condition.
        if ((kond.StaffelME == Constants.StaffelMengeart.Verkauf
          && kond.StaffelMenge > poslist.Sum(p => (Math.Truncate(p.VerkaufsMenge() * faktor) / faktor)))
          || (kond.StaffelME == Constants.StaffelMengeart.Verpackung
          && kond.StaffelMenge > poslist.Sum(p => (Math.Truncate(p.VerpackungsMenge() * faktor) / faktor)))
          || (kond.StaffelME == Constants.StaffelMengeart.Paletten
          && kond.StaffelMenge > poslist.Sum(p => p.AnzahlPaletten(man))))
        {
          continue;
        }

        // A position can collect several tier conditions here, one for each condition it matched.
        poslist.ForEach(p => p.StaffelKonditionen().Add(kond));
      }

      // Positionen neu berechnen
      foreach (BelegPosition pos in lieferpositionen)
      {
        // Every delivery position is recalculated, including those left with an empty list, so
        // removed tiers take effect.
        pos.SetStaffelKonditionen();
      }
    }

    /// <summary>
    /// Rebuilds each article or service position's Staffel list from the stored document
    /// conditions, using tier entries whose BelPosID equals the position handle.
    /// </summary>
    private void InitStaffelKonditionen(Mandant man, Beleg beleg)
    {
      List<KonditionAbfItem> konds = KonditionenVKData.Get(man, beleg.Handle);

      // Alle alten Staffelkonditionen entfernen
      foreach (BelegPosition pos in beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel || p.Positionstyp == Positionstyp.Serviceartikel))
      {
        List<KonditionItem> staffelkonditionen = pos.StaffelKonditionen();
        staffelkonditionen.Clear();

        foreach (KonditionAbfItem kond in konds.Where(k => k.IsSortimentStaffelKondition && k.BelPosID == pos.Handle))
          staffelkonditionen.Add(kond);
      }

    }

    /// <summary>
    /// Uses the stored USER_KondEinzelPreis as the base. It subtracts the sum of all Verdeckt
    /// amounts from that base and marks the price manual. Example: base 100, amounts 5 and 3, new
    /// price 92. Because the base stays stored, repeated runs give 92 again instead of compounding.
    /// </summary>
    private static void RecalcVerdeckteKonditionen(KonditionList konds, BelegPosition pos)
    {
      if (!(MustRecalcVerdeckteKonditionen(pos)))
        return;

      decimal originalEinzelpreis = ConversionHelper.ToDecimal(pos.UserProperties["USER_KondEinzelPreis"].Value);
      decimal sum = decimal.Zero;

      foreach (KonditionAbfItem kond in konds.Where(k => k.KonditionTyp == Constants.KonditionTyp.Verdeckt))
      {
        kond.Calculate(originalEinzelpreis, decimal.Zero);
        sum += kond.Betrag ?? 0;
      }

      // A zero total leaves the price and its manual flag untouched.
      if (sum == decimal.Zero)
        return;

      pos.Einzelpreis = originalEinzelpreis - sum;
      pos.IstEinzelpreisManuell = true;
    }

    /// <summary>
    /// Besides returning a result, the method stores the current price as the base when none is
    /// stored yet. Because a stored zero counts as none, a base of zero is captured again on every
    /// call.
    /// </summary>
    public static bool MustRecalcVerdeckteKonditionen(BelegPosition pos)
    {
      decimal originalEinzelpreis = ConversionHelper.ToDecimal(pos.UserProperties["USER_KondEinzelPreis"].Value);

      if ((ConversionHelper.ToDecimal(pos.UserProperties["USER_KondEinzelPreis"].Value) == decimal.Zero))
      {
        pos.UserProperties["USER_KondEinzelPreis"].Value = pos.Einzelpreis;
        return true;
      }
      else if ((originalEinzelpreis != pos.Einzelpreis && pos.IstEinzelpreisManuell == true))
        return true;

      return false;
    }

    private static void ResetUserFields(BelegPosition pos)
    {
      // A null position is ignored.
      if (pos == null)
        return;

      pos.UserProperties["USER_KonditionenSatz"].Value = 0;
      pos.UserProperties["USER_KonditionenBetrag"].Value = 0;
    }

    /// <summary>
    /// Initialisiert den Kondoitinonsmanager mit Daten aus dem Beleg.
    /// </summary>
    /// <param name="man"></param>
    /// <param name="beleg"></param>
    /// <returns></returns>
    public static KonditionenManager FromBeleg(Mandant man, Beleg beleg)
    {
      try
      {
        // A document without an account fails here; the catch below logs the exception and
        // rethrows it.
        if (String.IsNullOrWhiteSpace(beleg.A0Konto))
          throw new ArgumentException("Please init Beleg.Konto first");

        // Later calls return the cached instance without reloading. Changes to the condition list
        // or the date are not picked up while the entry exists, and the `as` cast yields null for
        // a stored object of another type.
        if (beleg.GarritixProperties.ExistParameter("belnetorKonditionenManager"))
          return beleg.GarritixProperties.ObjectValues["belnetorKonditionenManager"] as KonditionenManager;

        DateTime konditionsDatum = beleg.GetKonditionenDatum();
        // Reads the per-document-type auto flag that CalculateBelegKonditionen checks before
        // applying tier conditions.
        beleg.UserProperties["USER_IstStaffelKonditionenAuto"].Value = GenericDeviceDapper.ExecuteScalar<bool>(man.MainDevice, @"select USER_IstStaffelKonditionenAuto from KHKVKBelegarten Where Kennzeichen = @kennzeichen", new { kennzeichen = beleg.Kennzeichen });

        // The master list is loaded for the document's Konditionsliste user field and its
        // conditions date; a null result becomes an empty list.
        KonditionenManager kondMgr = new KonditionenManager()
        {
          KonditionenStamm = KonditionenData.Get(man, ConversionHelper.ToString(beleg.UserProperties["USER_Konditionsliste"].Value), konditionsDatum) ?? new List<KonditionItem>()
        };

        // Cached under the same key that the check above reads.
        beleg.GarritixProperties.ObjectValues["belnetorKonditionenManager"] = kondMgr;

        return kondMgr;
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        throw;
      }
    }

    /// <summary>
    /// Konditionen im Beleg/ BelegPosition komplett vom Stamm neu initialisieren
    /// </summary>
    /// <param name="man"></param>
    /// <param name="beleg"></param>
    public static void ReinitKonditionen(Mandant man, Beleg beleg)
    {
      try
      {
        // Positions of every type are reloaded from master data. The value -1 marks a full
        // re-init, which CalculateKonditionenSonderpreis and CalculateKonditionen read to
        // recalculate even in successor documents or when the price is manual.
        foreach (BelegPosition pos in beleg.Positionen)
        {
          HandleSetArtikel(man, pos);
          pos.GARRITIXProperties.ShortValues["belnetorKonditionenManuell"] = -1;
        }
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        throw;
      }
    }

    /// <summary>
    /// Konditionen im Beleg/BelegPosition initialisieren
    /// </summary>
    /// <param name="man"></param>
    /// <param name="beleg"></param>
    private static void InitKonditionen(Mandant man, Beleg beleg)
    {
      // Loads the stored conditions once. Entries with BelPosID 0 become the document list and the
      // rest go to positions by handle. Positions that already hold a list keep it.
      List<KonditionAbfItem> konds = KonditionenVKData.Get(man, beleg.Handle);

      KonditionList list = new KonditionList();
      list.AddRange(konds.Where(k => k.BelPosID == 0));
      beleg.SetKonditionen(list);

      foreach (BelegPosition pos in beleg.Positionen)
      {
        if (pos.HasKonditionen())
          continue;

        list = new KonditionList();
        list.AddRange(konds.Where(k => k.BelPosID == pos.Handle));
        // Each position's entries are removed once assigned, so later lookups scan a shorter list.
        konds.RemoveAll(k => k.BelPosID == pos.Handle);
        pos.SetKonditionen(list);
      }
    }

    private static void RemoveVerdeckteConditionenIfRequired(KonditionList konds, BelegPosition pos)
    {
      // Verdeckt conditions are dropped only when the position flag exists and is non-zero.
      if (pos.GARRITIXProperties.ExistParameter("belnetorRemoveVerdeckteKonditionen") == false)
        return;

      if (pos.GARRITIXProperties.IntegerValues["belnetorRemoveVerdeckteKonditionen"].ToBoolean() == false)
        return;

      konds.Remove(k => k.KonditionTyp == Constants.KonditionTyp.Verdeckt);
    }

    private static void CalculateVerdeckteKonditionen(KonditionList konds, BelegPosition pos)
    {
      // Removal runs before the recalculation, so dropped Verdeckt conditions add nothing to the
      // subtracted sum.
      RemoveVerdeckteConditionenIfRequired(konds, pos);
      RecalcVerdeckteKonditionen(konds, pos);
    }

    private static void CalculateKonditionenSonderpreis(Mandant man, Beleg beleg, BelegPosition pos, KonditionList konds)
    {
      // Special prices are only looked up for documents without a predecessor, unless a full
      // re-init was requested (ReinitKonditionen writes -1).
      if (beleg.HandleReferenzbeleg != 0 && !(pos.GARRITIXProperties.ExistParameter("belnetorKonditionenManuell") && pos.GARRITIXProperties.ShortValues["belnetorKonditionenManuell"].ToInt16() == -1))
        return;

      // Without a Sonderpreis entry the list is left unchanged.
      if (konds.Any(k => k.KonditionTyp == Constants.KonditionTyp.SonderPreis) == false)
        return;

      // From here on the list holds only Sonderpreis entries, so the level loop in
      // CalculateKonditionen finds nothing else to compute for this position.
      konds.Remove(k => k.KonditionTyp != Constants.KonditionTyp.SonderPreis);
      short initParam = 0;
      if (pos.GARRITIXProperties.ExistParameter("belnetorKonditionenManuell"))
        initParam = pos.GARRITIXProperties.ShortValues["belnetorKonditionenManuell"].ToInt16();

      // A manual price blocks the special price unless the re-init flag is set to any non-zero
      // value.
      if (pos.IstEinzelpreisManuell && initParam == 0)
        return;

      DateTime konditionsDatum = pos.Parent.GetKonditionenDatum();
      // The master definitions are read again on every call, not from the cached manager, and only
      // the first Sonderpreis definition is used.
      List<KonditionItem> defs = KonditionenData.Get(man, ConversionHelper.ToString(pos.Parent.UserProperties["USER_Konditionsliste"].Value), konditionsDatum) ?? new List<KonditionItem>();
      KonditionItem sonderPreisKond = defs.Find(k => k.KonditionTyp == Constants.KonditionTyp.SonderPreis);
      if (sonderPreisKond == null)
        return;

      List<KonditionArtikelItem> list = sonderPreisKond.KonditionArtikelList
        .Where(ka => ((new Wildcard(!String.IsNullOrWhiteSpace(ConversionHelper.ToString(ka.Hauptartikelgruppe)) ? ConversionHelper.ToString(ka.Hauptartikelgruppe) : pos.Hauptartikelgruppe)).IsMatch(pos.Hauptartikelgruppe))
          && ((new Wildcard(!String.IsNullOrWhiteSpace(ConversionHelper.ToString(ka.Vaterartikelgruppe)) ? ConversionHelper.ToString(ka.Vaterartikelgruppe) : pos.Vaterartikelgruppe)).IsMatch(pos.Vaterartikelgruppe))
          && ((new Wildcard(!String.IsNullOrWhiteSpace(ConversionHelper.ToString(ka.Artikelgruppe)) ? ConversionHelper.ToString(ka.Artikelgruppe) : pos.Artikelgruppe)).IsMatch(pos.Artikelgruppe))
          && ((new Wildcard(!String.IsNullOrWhiteSpace(ConversionHelper.ToString(ka.Artikelnummer)) ? ConversionHelper.ToString(ka.Artikelnummer) : pos.Artikelnummer)).IsMatch(pos.Artikelnummer))).ToList();
      if (list.Any() == false)
        return;

      // The price is saved before it is overwritten, using the same rules as in
      // ApplyStaffelKonditionen.
      if ((pos.UserProperties["USER_KondOriginalPreis"].Value.ToDecimal() != pos.Einzelpreis) || pos.IstEinzelpreisManuell == false)
        pos.UserProperties["USER_KondOriginalPreis"].Value = pos.Einzelpreis;

      if ((pos.UserProperties["USER_KondOriginalPreisManuell"].Value.ToDBBoolean() == 0 || pos.IstEinzelpreisManuell == false))
        pos.UserProperties["USER_KondOriginalPreisManuell"].Value = pos.IstEinzelpreisManuell;

      // Sorting descending puts rows with a filled article number ahead of rows with an empty or
      // null one, because null and empty strings sort lowest; the group levels break ties in the
      // same way.
      list = list.OrderByDescending(k => k.Artikelnummer).ThenByDescending(k => k.Artikelgruppe).ThenByDescending(k => k.Vaterartikelgruppe).ThenByDescending(k => k.Hauptartikelgruppe).ToList();

      // A null special price becomes 0 on both the condition and the position. The price is marked
      // manual so the next run hits the check above unless the re-init flag is set.
      konds.FirstOrDefault().Sonderpreis = list.FirstOrDefault().SonderPreis ?? 0;

      pos.Einzelpreis = list.FirstOrDefault().SonderPreis ?? 0;
      pos.IstEinzelpreisManuell = true;
    }

    /// <summary>
    /// Conditions are processed in order of Ebene, KonditionTyp and StaffelMenge. Within one level,
    /// every invoice- or base-effective condition uses the same base. When the level changes, the
    /// base drops by the amounts summed on the previous level. Example: base 100 and level-1
    /// amounts 10 and 5 give a level-2 base of 85.
    /// </summary>
    private static void CalculateKonditionen(Mandant man, BelegPosition pos, KonditionList konds)
    {
      int ebene = 0;
      int? lastEbene = null;

      // The starting base is the net position amount after the existing discount.
      decimal basis = pos.Gesamtpreis - pos.RabattBetrag;
      decimal basisEW = pos.GesamtpreisInternEW;

      decimal betragNW = 0;
      decimal betragEWNW = 0;

      decimal betragNWAlt = 0;
      decimal betragEWNWAlt = 0;

      // This may reduce the list to Sonderpreis entries and change Einzelpreis before the loop
      // runs.
      CalculateKonditionenSonderpreis(man, pos.Parent, pos, konds);

      short initParam = 0;
      if (pos.GARRITIXProperties.ExistParameter("belnetorKonditionenManuell"))
        initParam = pos.GARRITIXProperties.ShortValues["belnetorKonditionenManuell"].ToInt16();

      foreach (KonditionAbfItem k in konds.Where(k => k.KonditionTyp == Constants.KonditionTyp.Rechnungswirksam || k.KonditionTyp == Constants.KonditionTyp.BasisWirksam || k.KonditionTyp == Constants.KonditionTyp.RechnungsUnwirksam).OrderBy(k => k.Ebene).ThenBy(k => k.KonditionTyp).ThenBy(m => m.StaffelMenge))
      {
        // Moment Konditionen aus Referenzbeleg übernommen dann berechnen. #15741 Ticket
        if (pos.Parent.HandleReferenzbeleg == 0 || initParam == -1)
        {
          // In new documents or on re-init, a tier condition that fails its quantity check is
          // zeroed so it contributes nothing.
          if(ValidateKonditionenStaffelmenge(man, pos, k, konds) == false)
          {
            k.Basis = 0m;
            k.BasisEW = 0m;

            k.Betrag = 0m;
            k.BetragEW = 0m;

            continue;
          }
        }
        else
        {
          // In successor documents, a tier condition taken over with zero amount and zero base was
          // not applied before and is skipped; all others are recalculated.
          if (k.Betrag == decimal.Zero && k.Basis == decimal.Zero && k.StaffelKonditionModus != Constants.StaffelKonditionModus.Keine)
            continue;
        }

        ebene = k.Ebene;

        // The first item has a null lastEbene, so the base is reduced only when a later item
        // starts a new level.
        if (lastEbene.HasValue && ebene != lastEbene.Value)
        {
          basis -= betragNW;
          basisEW -= betragEWNW;

          betragNW = 0;
          betragEWNW = 0;
        }

        if (k.KonditionTyp != Constants.KonditionTyp.RechnungsUnwirksam)
        {
          k.Calculate(basis, basisEW);

          betragNW += k.Betrag ?? 0;
          betragEWNW += k.BetragEW ?? 0;

          lastEbene = (int)k.Ebene;
        }
        else
        {
            // A RechnungsUnwirksam item never reduces the invoice base. When it opens a new level,
            // its base is also reduced by the RechnungsUnwirksam amounts accumulated so far, which
            // are never reset.
            if (lastEbene.HasValue && ebene != lastEbene.Value)
              k.Calculate(basis - betragNWAlt, basisEW - betragEWNWAlt);
            else
              k.Calculate(basis, basisEW);

          betragNWAlt += k.Betrag ?? 0;
          betragEWNWAlt += k.BetragEW ?? 0;

          lastEbene = (int)k.Ebene;
        }
      }

      // set pos staffelkondition user fields:
      decimal satz = 0;
      // The rate is a percentage of the net amount, for example amount 15 on net 200 gives 7.5. A
      // zero net amount leaves the rate at 0 and avoids division by zero.
      var betrag = konds.GetBetragRechnungswirksam;
      if ((pos.Gesamtpreis - pos.RabattBetrag) != decimal.Zero)
        satz = (betrag * 100) / (pos.Gesamtpreis - pos.RabattBetrag);

      pos.UserProperties["USER_KonditionenSatz"].Value = Math.Round(satz, 14);
      pos.UserProperties["USER_KonditionenBetrag"].Value = betrag;

      // not effective konditionen:
      decimal satzNichtWirksam = 0;
      // Same calculation for the non-effective amount, stored without rounding.
      var betragNichtWirksam = konds.GetBetragRechnungsUnwirksam;
      if ((pos.Gesamtpreis - pos.RabattBetrag) != decimal.Zero)
        satzNichtWirksam = (betragNichtWirksam * 100) / (pos.Gesamtpreis - pos.RabattBetrag);

      pos.UserProperties["USER_KonditionenSatzNichtWirksam"].Value = satzNichtWirksam;
      pos.UserProperties["USER_KonditionenBetragNichtWirksam"].Value = betragNichtWirksam;
    }

    /// <summary>
    /// Konditionenliste aus dem Beleg holen und bei Bedarf initialisieren
    /// </summary>
    /// <param name="man"></param>
    /// <param name="beleg"></param>
    /// <returns></returns>
    public static KonditionList GetKonditionen(Mandant man, Beleg beleg)
    {
      // Initialisation also fills the lists of all positions that have none yet.
      if (beleg.HasKonditionen() == false)
      {
        InitKonditionen(man, beleg);
      }

      return beleg.GetKonditionen();
    }

    /// <summary>
    /// Konditionenliste aus der Belegposition holen und bei Bedarf initialisieren
    /// </summary>
    /// <param name="man"></param>
    /// <param name="pos"></param>
    /// <returns></returns>
    public static KonditionList GetKonditionen(Mandant man, BelegPosition pos)
    {
      try
      {
        // A suppressed position gets empty user fields and an empty list, which replaces any list
        // it already had.
        if (pos.IstKonditionUnterdruecken(man))
        {
          // avoid calc engine eventhandler:
          pos.ResetKonditionenUserFields();
          pos.SetKonditionen(new KonditionList());
          return pos.GetKonditionen();
        }

        // A single position without a list triggers initialisation of the whole document.
        if (pos.HasKonditionen() == false)
        {
          InitKonditionen(man, pos.Parent);
        }

        return pos.GetKonditionen();
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        throw;
      }
    }

    /// <summary>
    /// Prüft, ob die KonditionAbfItem angewendet werden soll Staffelmenge
    /// </summary>
    /// <param name="pos"></param>
    /// <param name="kondAbfItem">Kondition</param>
    /// <returns></returns>
    public static bool ValidateKonditionenStaffelmenge(Mandant man, BelegPosition pos, KonditionAbfItem kondAbfItem, KonditionList konds)
    {
      // Conditions without a tier mode always apply.
      if (kondAbfItem.StaffelKonditionModus == Constants.StaffelKonditionModus.Keine)
        return true;

      decimal faktor = (decimal)Math.Pow(10, kondAbfItem.DezimalstellenPreis ?? 0);

      List<BelegPosition> lieferpositionen = pos.Parent.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel || p.Positionstyp == Positionstyp.Serviceartikel).ToList();
      // Quantities count across every delivery position in the document that carries the same
      // KonditionID. If none does, including the current position, the condition is rejected.
      List<BelegPosition> kondPositionen = lieferpositionen.Where(p => p.GetKonditionen().ToList().Exists(k => k.KonditionID == kondAbfItem.KonditionID)).ToList();

      if (kondPositionen.Any() == false)
        return false;

      if (kondAbfItem.StaffelKonditionModus == Constants.StaffelKonditionModus.AdditiveStaffel)
      {
        // Additive tier: the combined quantity must reach StaffelMenge. Example: threshold 10 with
        // quantities 6 and 5 gives 11, so it applies.
        if (kondAbfItem.StaffelME == Constants.StaffelMengeart.Verkauf && kondAbfItem.StaffelMenge > (kondPositionen.Sum(p => (Math.Truncate(p.VerkaufsMenge() * faktor) / faktor))))
          return false;
        else if (kondAbfItem.StaffelME == Constants.StaffelMengeart.Verpackung && kondAbfItem.StaffelMenge > (kondPositionen.Sum(p => (Math.Truncate(p.VerpackungsMenge() * faktor) / faktor))))
          return false;
        else if (kondAbfItem.StaffelME == Constants.StaffelMengeart.Paletten && kondAbfItem.StaffelMenge > kondPositionen.Sum(p => p.AnzahlPaletten(man)))
          return false;

        return true;
      }
      else if (kondAbfItem.StaffelKonditionModus == Constants.StaffelKonditionModus.HoechsteStaffel)
      {
        // A StaffelME that is null or outside the three units leaves the quantity at 0, so the
        // condition fails for any positive threshold.
        decimal kondPosStaffelmenge = default(decimal);
        if (kondAbfItem.StaffelME != null)
        {
          switch (kondAbfItem.StaffelME)
          {
            case Constants.StaffelMengeart.Verkauf:
              kondPosStaffelmenge = kondPositionen.Sum(p => (Math.Truncate(p.VerkaufsMenge() * faktor) / faktor));
              break;
            case Constants.StaffelMengeart.Verpackung:
              kondPosStaffelmenge = kondPositionen.Sum(p => (Math.Truncate(p.VerpackungsMenge() * faktor) / faktor));
              break;
            case Constants.StaffelMengeart.Paletten:
              kondPosStaffelmenge = kondPositionen.Sum(p => p.AnzahlPaletten(man));
              break;
          }
        }

        if (kondPosStaffelmenge < kondAbfItem.StaffelMenge)
          return false;

        // Scheint in der gleichen Position mehrere Staffelkonditionen zu geben die in Frage kommen
        if (konds.Any(p => p.StaffelMenge > kondAbfItem.StaffelMenge && kondPosStaffelmenge >= p.StaffelMenge))
          return false;

        return true;
      }

      // Any other tier mode is accepted.
      return true;
    }

    /// <summary>
    /// Konditionen bei Nachfolgebeleg aus Referenz laden
    /// </summary>
    /// <param name="man"></param>
    /// <param name="beleg"></param>
    /// <param name="refBelId"></param>
    public static void InitKonditionenFromReferenz(Mandant man, Beleg beleg, int refBelId)
    {
      try
      {
        // With refBelId 0 the document keeps its current document-level list.
        if (refBelId != 0)
        {
          KonditionList list = new KonditionList();
          list.AddRange(KonditionenVKData.Get(man, refBelId).Where(k => k.BelPosID == 0));
          beleg.SetKonditionen(list);
        }

        // Group total positions are included here, unlike in the other position loops. Each one is
        // loaded and calculated before the document total is calculated.
        foreach (BelegPosition pos in beleg.Positionen.Where(a => a.Positionstyp == Positionstyp.Artikel ||
                                                                  a.Positionstyp == Positionstyp.Serviceartikel ||
                                                                  a.Positionstyp == Positionstyp.Gruppensumme))
        {
          InitKonditionenFromReferenz(man, pos);
          CalculatePositionKonditionen(man, pos);
        }

        CalculateBeleg(man, beleg);
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        throw;
      }
    }

    /// <summary>
    /// Konditionen bei Nachfolgebeleg initialisieren
    /// </summary>
    /// <param name="man"></param>
    /// <param name="belPos"></param>
    public static void InitKonditionenFromReferenz(Mandant man, BelegPosition belPos)
    {
      try
      {
        // When no reference is found this passes 0; the loaded list replaces the position's
        // current one.
        int belPosRefID = GetReferenzBelPosID(man, belPos); 

        List<KonditionAbfItem> konds = KonditionenVKData.GetReferenz(man, belPosRefID);
        var kList = new KonditionList();
        kList.AddRange(konds);
        belPos.SetKonditionen(kList);

      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        throw;
      }
    }

    private static int GetReferenzBelPosID(Mandant man, BelegPosition belPos)
    {
      // A direct reference handle takes precedence. Otherwise the last process reference is used,
      // at its deepest non-zero level from 5 down to 1, and 0 means none was found.
      if (belPos.HandleReferenz > 0)
        return belPos.HandleReferenz;

      var lastReferenz = belPos.VorgangspositionsReferenzen.LastOrDefault();
      if (lastReferenz == null)
        return 0;

      if (lastReferenz.ReferenzEbene5 > 0)
        return lastReferenz.ReferenzEbene5;
      else if (lastReferenz.ReferenzEbene4 > 0)
        return lastReferenz.ReferenzEbene4;
      else if (lastReferenz.ReferenzEbene3 > 0)
        return lastReferenz.ReferenzEbene3;
      else if (lastReferenz.ReferenzEbene2 > 0)
        return lastReferenz.ReferenzEbene2;
      else if (lastReferenz.ReferenzEbene1 > 0)
        return lastReferenz.ReferenzEbene1;
      else
        return 0;
    }

    /// <summary>
    /// Konditionen auf Belegposition kopieren
    /// </summary>
    /// <param name="man"></param>
    /// <param name="belPosFrom"></param>
    /// <param name="belPosTo"></param>
    public static void InitKonditionenFromCopy(Mandant man, BelegPosition belPosFrom, BelegPosition belPosTo)
    {
      try
      {
        // The conditions are read by the source position's handle and replace the target's list.
        List<KonditionAbfItem> konds = KonditionenVKData.GetReferenz(man, belPosFrom.Handle);
        var kList = new KonditionList();
        kList.AddRange(konds);
        belPosTo.SetKonditionen(kList);

      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        throw;
      }
    }

    public void CalculateBelegKonditionen(Mandant man, Beleg beleg, bool force = false)
    {
      try
      {
        // Runs only when the document type enables automatic tier conditions or when force is set.
        if (beleg.UserProperties["USER_IstStaffelKonditionenAuto"].Value.ToBoolean() == false && force == false)
          return;

        // While this is -1, ProcessBelegPositionCalculate returns at once, so calls made during
        // the application do not start it again.
        beleg.GarritixProperties.IntegerValues["belnetorStaffelKonditionenCalculate"] = -1;

        // Successor documents keep the tier conditions taken over from the reference.
        if (beleg.HandleReferenzbeleg == 0)
          ApplyStaffelKonditionen(man, beleg);

        beleg.GarritixProperties.IntegerValues["belnetorStaffelKonditionenCalculate"] = 0;
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        throw;
      }
    }

    public void ProcessBelegPositionCalculate(Mandant man, BelegPosition belPos)
    {
      try
      {
        // Creates the flag with 0 on first use so that the read below finds it.
        if (belPos.Parent.GarritixProperties.ExistParameter("belnetorStaffelKonditionenCalculate") == false)
          belPos.Parent.GarritixProperties.IntegerValues["belnetorStaffelKonditionenCalculate"] = 0;

        if (belPos.Parent.GarritixProperties.IntegerValues["belnetorStaffelKonditionenCalculate"].ToBoolean() == true)
          return;

        CalculateBelegKonditionen(man, belPos.Parent);
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        throw;
      }
    }

    /// <summary>
    /// Order matters: the list is fetched lazily, Verdeckt conditions change the price first, the
    /// remaining conditions are calculated next, and the margin is computed last.
    /// </summary>
    public static void CalculatePositionKonditionen(Mandant man, BelegPosition pos)
    {
      try
      {
        KonditionList konds = GetKonditionen(man, pos);
        if (konds.Any() == false)
          ResetUserFields(pos);

        CalculateVerdeckteKonditionen(konds, pos);
        CalculateKonditionen(man, pos, konds);
        pos.CalculateRoherloes();
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        throw;
      }
    }

    public static void HandleSetArtikel(Mandant man, BelegPosition pos)
    {
      try
      {
        // Replaces the position's list with its master conditions.
        KonditionList konds = KonditionenVKData.GetStammForPos(man, pos);
        pos.SetKonditionen(konds);
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        throw;
      }
    }

    public static void CalculateBeleg(Mandant man, Beleg beleg)
    {
      try
      {
        // The flag alternates. It is set true before the document is recalculated and is not
        // cleared here afterwards, so the next call, including one made during that recalculation,
        // only clears it and returns.
        if (beleg.GarritixProperties.ExistParameter("belnetorKonditionenFlag") == false)
          beleg.GarritixProperties.IntegerValues["belnetorKonditionenFlag"] = false.ToInt32();

        if (beleg.GarritixProperties.IntegerValues["belnetorKonditionenFlag"].ToBoolean() == true)
        {
          beleg.GarritixProperties.IntegerValues["belnetorKonditionenFlag"] = false.ToInt32();
          return;
        }

        foreach (KonditionAbfItem k in beleg.GetKonditionen())
        {
          // Document-level entries with RueckstellungKonto "debitor", in any letter case, are
          // calculated on the gross amounts.
          if (k.RueckstellungKonto.ToLower() == "debitor")
            k.Calculate(beleg.Bruttobetrag, beleg.BruttobetragEW);
        } // end foreach Konditionen

        decimal konditionBasisBetrag = decimal.Zero;
        beleg.GarritixProperties.IntegerValues["belnetorKonditionenFlag"] = true.ToInt32();
        foreach (BelegPosition pos in beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel || p.Positionstyp == Positionstyp.Serviceartikel))
        {
          IEnumerable<KonditionAbfItem> konds = GetKonditionen(man, pos).Where(k => k.KonditionTyp == Constants.KonditionTyp.BasisWirksam || k.KonditionTyp == Constants.KonditionTyp.Rechnungswirksam);
          // The effective condition amounts are added to the position discount. VKIstRabattfaehig
          // is saved and forced to true for the document recalculation, then restored below.
          pos.RabattBetrag += konds.Sum(k => k.Betrag ?? 0);
          pos.GARRITIXProperties.IntegerValues["belnetorKondVKIstRabattfaehig"] = pos.VKIstRabattfaehig.ToInt32();
          pos.VKIstRabattfaehig = true;

          // Summe der Basiswirksamen Konditionsbeträge aus Belegpositionen
          konditionBasisBetrag += konds.Where(k => k.KonditionTyp == Constants.KonditionTyp.BasisWirksam).Sum(k => k.Betrag ?? 0);
        }
        // The total of base-effective amounts from all positions is stored on the document.
        beleg.UserProperties["USER_KondBasisWirksamBetrag"].Value = konditionBasisBetrag;

        beleg.Calculate(false);

        foreach (BelegPosition pos in beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel || p.Positionstyp == Positionstyp.Serviceartikel))
        {
          // Each position gets its saved flag back and is recalculated after the document.
          pos.VKIstRabattfaehig = pos.GARRITIXProperties.IntegerValues["belnetorKondVKIstRabattfaehig"].ToBoolean();
          pos.Calculate();
        }
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        throw;
      }
    }
    
  }
}
