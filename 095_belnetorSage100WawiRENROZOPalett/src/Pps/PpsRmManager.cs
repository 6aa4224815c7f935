/*
 * Prepares a production feedback (Rueckmeldung) for booking: it assigns pallet stock to the
 * reported quantity, makes the storage-place quantities add up to the feedback quantity, and fills
 * in missing batch (Charge) allocations from stock. Prepare runs these steps in a fixed order on
 * one feedback object, and each step rewrites or extends rm.Lagerplaetze. Pallet assignment first
 * turns reservations into pallet references, then pulls further quantity from pallet stock through
 * the shared PalettenManager, which stages each change; Execute then passes the staged work to
 * that manager. Quantities are compared in base units through MengenCalculator, and batch names
 * are matched case-insensitively.
 */
using belnetor.RENROZO;
using belnetor.RENROZO.Paletten;
using belnetor.RENROZO.Paletten.Data;
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Pps;
using belnetor.Sage100.Integration.Reservierung.Items;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Helpers;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using static belnetor.Sage100.Integration.MandantExtensions;
using ArtikelMengenart = belnetor.Shared.FromSage.ArtikelMengenart;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.Pps
{
  public class PpsRmManager
  {
    /// <summary>
    /// Holds the same parameter name that AssignPaletten reads as a literal; setting it to a
    /// non-zero value limits the requested quantities to positions that carry batches.
    /// </summary>
    private const string AssignLagerplaetzeParameter = "belnetorAssignLagerplaetze";
    private readonly Mandant _man;
    private readonly PpsRmConfig _cfg;
    /// <summary>
    /// Shared with the caller; pallet positions fetched from it are changed in place, and its
    /// Prepare and Execute act on everything staged here.
    /// </summary>
    private readonly PalettenManager _palettenManager;
    private readonly PalReservierungService _reservierungService;
    public PpsRmManager(Mandant man, PpsRmConfig cfg, PalettenManager palettenManager)
    {
      this._man = man;
      this._cfg = cfg;
      this._palettenManager = palettenManager;
      this._reservierungService = new PalReservierungService();
    }
    /// <summary>
    /// The order matters: pallets first (this may replace rm.Lagerplaetze), then quantity
    /// alignment, then batch filling based on the aligned places. istFremdFertigung is looked up
    /// from the production order when left null.
    /// </summary>
    public void Prepare(Rueckmeldung rm, bool? istFremdFertigung = null)
    {
      this.AssignPaletten(rm, istFremdFertigung);
      this.SyncLagerPos(rm);
      this.AssignChargen(rm);
    }
    /// <summary>
    /// Only delegates, so Prepare should already have run for every feedback whose changes are to
    /// be carried out.
    /// </summary>
    public void Execute() => this._palettenManager.Execute();
    private void AssignPaletten(Rueckmeldung rm, bool? istFremdFertigung = null)
    {
      // Only feedbacks of type 2 take pallets, and only when a withdrawal mode is configured.
      if (rm.RueckmeldungTyp != 2 || this._cfg.PalettenEntnahmeMode == PalettenEntnahmeMode.None)
        return;
      // A failed feedback is flagged so the GARRITIX handling is skipped, and no pallets are assigned.
      if (rm.Errors.Any<ApplicationStateInfoItem>() && rm.Status != DatabaseStatus.Successfull)
      {
        rm.GarritixProperties.ShortValues["belnetorRVBIgnoreGARRITIX"] = (short) -1;
      }
      else
      {
        ArtikelItem data = rm.ArtikelItem(this._man);
        if (!PalettenHelper.IstVersandeinheitenArtikel(data))
          return;
        if (!istFremdFertigung.HasValue)
        {
          // nullable is always null here, so the result is just the looked-up flag.
          bool? nullable = istFremdFertigung;
          bool flag = FertigungsAuftragProvider.IsFremdFertigung(this._man, rm.BelegHandle);
          istFremdFertigung = new bool?(nullable.GetValueOrDefault() | flag);
        }
        if (rm.Lagerplaetze == null)
          rm.Lagerplaetze = new LagerPositionCollection();
        int lagerplatzForRueckmeldung = RueckmeldungProvider.GetLagerplatzForRueckmeldung(this._man, rm, istFremdFertigung.GetValueOrDefault());
        decimal mengeBasis = new MengenCalculator(data).GetMengeBasis(rm.Menge, ArtikelMengenart.Fertigung, false);
        // Sums the base quantity already on this feedback's pallets for the same article and
        // variant. If that total equals the reported base quantity, for example 10 and 10, the
        // feedback is already fully palletized and nothing more happens.
        decimal? nullable1 = PalettenDataPps.GetPaletten(this._man, rm).SelectMany<PaletteItem, PalettePosItem>((Func<PaletteItem, IEnumerable<PalettePosItem>>) (p => p.Positionen)).Where<PalettePosItem>((Func<PalettePosItem, bool>) (p =>
        {
          if (p.Artikelnummer == rm.Artikelnummer)
          {
            int? auspraegungId = p.AuspraegungID;
            int auspraegungsHandle = rm.AuspraegungsHandle;
            if (auspraegungId.GetValueOrDefault() == auspraegungsHandle & auspraegungId.HasValue)
              return true;
          }
          return false;
        })).Sum<PalettePosItem>((Func<PalettePosItem, Decimal?>) (p => p.MengeBasis));
        decimal num1 = mengeBasis;
        Decimal? nullable2 = nullable1;
        if (num1 == nullable2.GetValueOrDefault() && nullable2.HasValue)
          return;
        List<int> intList = new List<int>();
        // Restricts the search to the places named in the feedback, or else to the place derived
        // for the feedback; with AllLager set the list stays empty.
        if (!this._cfg.AllLager)
        {
          intList.AddRange((IEnumerable<int>) rm.Lagerplaetze.Select<LagerPosition, int>((Func<LagerPosition, int>) (l => l.PlatzHandle)));
          if (!intList.Any<int>() && lagerplatzForRueckmeldung > 0)
            intList.AddRange((IEnumerable<int>) new List<int>()
            {
              lagerplatzForRueckmeldung
            });
        }
        // Batch and serial numbers are lowercased so later stock matching ignores case.
        string[] array1 = rm.Lagerplaetze.SelectMany<LagerPosition, string>((Func<LagerPosition, IEnumerable<string>>) (l => l.ChargenCollection.Select<ChargenEintrag, string>((Func<ChargenEintrag, string>) (c => c.Charge.ToLower())))).ToArray<string>();
        string[] array2 = rm.Lagerplaetze.SelectMany<LagerPosition, string>((Func<LagerPosition, IEnumerable<string>>) (l => l.SeriennummernEintraege.Select<SeriennummernEintrag, string>((Func<SeriennummernEintrag, string>) (s => s.Seriennummer.ToLower())))).ToArray<string>();
        bool flag1 = rm.GarritixProperties.ExistParameter("belnetorAssignLagerplaetze") && rm.GarritixProperties.ShortValues["belnetorAssignLagerplaetze"] != (short) 0 && !((IEnumerable<string>) array1).Any<string>();
        ChargeLpCol chargeLpCol = ChargeLpCol.FromLagerpositionCollection(rm.Lagerplaetze);
        if (flag1)
          chargeLpCol = chargeLpCol.GetPositionsWithChargen();
        MengenCalculator mengenCalculator = new MengenCalculator(data);
        // Any base quantity not covered by the given places is added as an item with place 0 and
        // no batch. Example: 10 reported, 6 on places, so an item of 4 with place 0 is merged.
        decimal num2 = mengenCalculator.GetMengeBasis(rm.Menge, ArtikelMengenart.Fertigung, false) - chargeLpCol.TotalMenge;
        if (num2 > 0M)
          chargeLpCol.Merge(new ChargeLpItem(0, num2, ""));
        // chargeLpCol is the same object that is later used as the wanted quantity for pallet
        // stock, so its total decides below whether stock is searched at all.
        List<belnetor.Sage100.Integration.Reservierung.Items.Reservierung> resvs = this._reservierungService.AssignPalettenReservations(this._man, this._palettenManager, rm.BelegHandle, data, rm.AuspraegungsHandle, chargeLpCol, intList.ToArray());
        this.PrepareReservierungen(resvs, rm);
        this._palettenManager.Prepare();
        // The feedback's places are replaced by those derived from the reservations, so earlier
        // place entries are dropped here.
        rm.Lagerplaetze = this.ReservationsToLagerpositionCollection(resvs, mengenCalculator, ArtikelMengenart.Fertigung);
        if (chargeLpCol.TotalMenge <= 0M)
          return;
        // Runs inside the mandant's open connection and transaction, filtered by release status,
        // places, batches, serial numbers and withdrawal mode.
        IEnumerable<PalPosRefFlatItem> palBestand = PalPosReferenceData.GetBestand(this._man.MainDevice.RealConnection(), this._man.MainDevice.RealTransaction(), this._man.Id, rm.Artikelnummer, rm.AuspraegungsHandle, this._cfg.FreigabeStatus.ToArray(), intList.ToArray(), array1, array2, this._cfg.PalettenEntnahmeMode);
        MengePositionItemCollection mengePositionItemCollection = this.AssignPaletten(palBestand, rm, chargeLpCol);
        this._palettenManager.Prepare();
        // Pallet takings are merged into the places built from the reservations.
        foreach (MengePositionItem mengenPos in (List<MengePositionItem>) mengePositionItemCollection)
          rm.Lagerplaetze.Merge(mengenPos.ToLagerPosition());
      }
    }
    /// <summary>
    /// Takes wanted quantities from the given pallet stock in a greedy way, books each taking on
    /// its pallet position, and returns the places and quantities taken. Wanted items with a batch
    /// sort before those without, since the empty string sorts last in descending order, and within
    /// one batch a specific place comes before place 0, which accepts any place.
    /// </summary>
    private MengePositionItemCollection AssignPaletten(
      IEnumerable<PalPosRefFlatItem> palBestand,
      Rueckmeldung rm,
      ChargeLpCol mengenSoll)
    {
      MengePositionItemCollection positionItemCollection = new MengePositionItemCollection();
      if (palBestand != null && palBestand.Any<PalPosRefFlatItem>())
      {
        foreach (ChargeLpItem menge in mengenSoll.Values.Where<ChargeLpItem>((Func<ChargeLpItem, bool>) (v => v.Menge > 0M)).OrderByDescending<ChargeLpItem, string>((Func<ChargeLpItem, string>) (v => v.Charge)).ThenByDescending<ChargeLpItem, int>((Func<ChargeLpItem, int>) (v => v.PlatzId)))
        {
          IEnumerable<PalPosRefFlatItem> source = palBestand;
          // Place 0 means no place filter.
          if (menge.PlatzId > 0)
            source = source.Where<PalPosRefFlatItem>((Func<PalPosRefFlatItem, bool>) (p =>
            {
              int? lagerplatzId = p.LagerplatzID;
              int platzId = menge.PlatzId;
              return lagerplatzId.GetValueOrDefault() == platzId & lagerplatzId.HasValue;
            }));
          if (!string.IsNullOrWhiteSpace(menge.Charge))
            source = source.Where<PalPosRefFlatItem>((Func<PalPosRefFlatItem, bool>) (p => menge.Charge.ToLower() == p.Charge?.ToLower()));
          foreach (PalPosRefFlatItem palPosRef in source)
          {
            PalettePosItem palPos = this._palettenManager.GetPalettePos(palPosRef.Versandeinheit, palPosRef.Belegjahr, palPosRef.StID);
            // Quantity already reserved for this production order is removed first, so it is not
            // handed out twice.
            this.SyncWithReservation(palPos, rm.BelegHandle);
            if (palPos.MengeBasis <= 0M)
              continue;
            MengePositionItem mengePositionItem;
            if (!string.IsNullOrWhiteSpace(palPosRef.Charge))
            {
              // For a batch position, the batch's own quantity limits the taking, not the position
              // total. Example: need 5, batch holds 3, so 3 is taken and 2 is still needed.
              if (palPosRef.ChargeMenge <= 0M)
                continue;
              PalettePosChargeItem palettePosChargeItem = palPos.Chargen.Find((Predicate<PalettePosChargeItem>) (c => c.Charge.ToLower() == palPosRef.Charge.ToLower() && c.Menge > 0M));
              Decimal subChargeMenge;
              if (palettePosChargeItem.Menge >= menge.Menge)
              {
                subChargeMenge = menge.Menge;
                menge.Menge = 0.0M;
              }
              else
              {
                subChargeMenge = palettePosChargeItem.Menge;
                menge.Menge -= palettePosChargeItem.Menge;
              }
              mengePositionItem = new MengePositionItem()
              {
                LagerPlatzId = palPos.ParentPalette.LagerplatzID.GetValueOrDefault(),
                MengeBasis = subChargeMenge,
                Chargen = new ChargePositionItemCollection()
                {
                  new ChargePositionItem()
                  {
                    Charge = palettePosChargeItem.Charge,
                    Menge = subChargeMenge
                  }
                }
              };
            }
            else if (palPos.MengeBasis >= menge.Menge)
            {
              // The pallet covers the rest, so only the needed amount is pulled. Example: need 4,
              // pallet holds 8, Pull(4) and the need drops to 0.
              mengePositionItem = palPos.ToMengePosition().Pull(menge.Menge);
              menge.Menge = 0.0M;
            }
            else
            {
              mengePositionItem = palPos.ToMengePosition();
              // The whole pallet is taken and the need drops by its quantity. Example: need 10,
              // pallet 6, so 4 remains for the next pallet.
              menge.Menge -= palPos.MengeBasis.GetValueOrDefault();
            }
            // Writes the taken quantity to the pallet position and stages the reference with the
            // pallet's place as both source and target.
            palPos.SetMenge(mengePositionItem);
            this._palettenManager.AddPalPosReference2PpsRm(palPos.ToPalPosReference(), rm, palPos.ParentPalette.LagerplatzID, palPos.ParentPalette.LagerplatzID, false);
            // Once pallets are booked, the standard GARRITIX handling must be skipped.
            rm.GarritixProperties.ShortValues["belnetorRVBIgnoreGARRITIX"] = (short) -1;
            MengePositionItem mengePositionItem3 = palPos.ToPalPosReference().ToMengePosition();
            mengePositionItem3.LagerPlatzId = palPos.ParentPalette.LagerplatzID.GetValueOrDefault();
            positionItemCollection.Add(mengePositionItem3);
            // Stops at the first pallet that fully covers the item; an unmet rest just stays in
            // menge.Menge.
            if (menge.Menge <= 0M)
              break;
          }
        }
      }
      return positionItemCollection;
    }
    /// <summary>
    /// Runs only for articles whose batch requirement value is 3. It sums the batches already named
    /// per lowercase batch, computes the uncovered base quantity, and pulls it from batch stock at
    /// the feedback's places.
    /// </summary>
    private void AssignChargen(Rueckmeldung rm)
    {
      ArtikelItem data = rm.ArtikelItem(this._man);
      if (data.Chargenpflicht.Value != 3)
        return;
      Dictionary<string, Decimal> chargen = new Dictionary<string, Decimal>();
      if (rm.Lagerplaetze == null)
        rm.Lagerplaetze = new LagerPositionCollection();
      rm.Lagerplaetze.ForEach((Action<LagerPosition>) (l => l.ChargenCollection?.ForEach((Action<ChargenEintrag>) (c =>
      {
        if (!chargen.ContainsKey(c.Charge.ToLower()))
          chargen.Add(c.Charge.ToLower(), 0.0M);
        chargen[c.Charge.ToLower()] += c.Menge;
      }))));
      Decimal newMengeBasis1 = chargen.Values.Sum<Decimal>((Func<Decimal, Decimal>) (m => m));
      Decimal newMengeBasis2 = new MengenCalculator(data).GetMengeBasis(rm.Menge, ArtikelMengenart.Fertigung, false) - newMengeBasis1;
      if (newMengeBasis2 <= 0M)
        return;
      // Stock is read only for the places already on the feedback.
      MengePositionItemCollection lagerBestand = LagerbestandData.GetLagerBestand(this._man, data, rm.AuspraegungsHandle, ((IEnumerable<LagerPosition>) rm.Lagerplaetze).Select<LagerPosition, int>((Func<LagerPosition, int>) (l => l.PlatzHandle)).ToArray<int>(), null, true);
      lagerBestand.ForEach((Action<MengePositionItem>) (b =>
      {
        if (b.Chargen == null)
          return;
        b.Chargen.Where<ChargePositionItem>((Func<ChargePositionItem, bool>) (c => chargen.ContainsKey(c.Charge.ToLower()))).ForEach((Action<ChargePositionItem>) (c =>
        {
          // Batch quantity already assigned is taken off each stock entry, so those amounts are
          // not offered again; a batch entry is clamped at 0.
          c.Menge = c.Menge <= chargen[c.Charge.ToLower()] ? 0.0M : c.Menge - chargen[c.Charge.ToLower()];
          b.MengeBasis -= chargen[c.Charge.ToLower()];
        }));
      }));
      foreach (MengePositionItem mengePositionItem in lagerBestand.Where<MengePositionItem>((Func<MengePositionItem, bool>) (b => b.MengeBasis > 0M)))
      {
        if (newMengeBasis2 <= 0M)
          break;
        // Takes the smaller of what is missing and what the stock entry holds. Example: 3 missing,
        // entry 5, so Pull(3) and the loop ends.
        LagerPosition pos = newMengeBasis2 > mengePositionItem.MengeBasis ? mengePositionItem.Pull(mengePositionItem.MengeBasis).ToLagerPosition() : mengePositionItem.Pull(newMengeBasis2).ToLagerPosition();
        rm.Lagerplaetze.Merge(pos);
        newMengeBasis2 -= pos.MengeBasis;
      }
    }
    /// <summary>
    /// Groups reservations by place ID text; a reservation without a place ID uses the empty string
    /// as key and place handle 0. Base quantities add up per place and batch, and Menge is
    /// recalculated from the running base total.
    /// </summary>
    private LagerPositionCollection ReservationsToLagerpositionCollection(
      List<belnetor.Sage100.Integration.Reservierung.Items.Reservierung> resvs,
      MengenCalculator mengenCalc,
      ArtikelMengenart mengenart)
    {
      LagerPositionCollection positionCollection = new LagerPositionCollection();
      foreach (belnetor.Sage100.Integration.Reservierung.Items.Reservierung resv in resvs)
      {
        if (!positionCollection.Contains(resv.PlatzID.ToString()))
          positionCollection.Add(new LagerPosition()
          {
            PlatzHandle = resv.PlatzID ?? 0,
            Kurzbezeichnung = resv.PlatzID.ToString(),
            ChargenCollection = new ChargenEintragCollection()
          });
        LagerPosition lagerPosition = positionCollection[resv.PlatzID.ToString()];
        lagerPosition.MengeBasis += resv.MengeBasis.GetValueOrDefault();
        lagerPosition.Menge = mengenCalc.GetMenge(lagerPosition.MengeBasis, mengenart, false);
        if (!string.IsNullOrWhiteSpace(resv.Charge))
        {
          ChargenEintrag chargenEintrag = lagerPosition.ChargenCollection.FirstOrDefault<ChargenEintrag>((Func<ChargenEintrag, bool>) (c => c.Charge.ToLower() == resv.Charge.ToLower()));
          if (chargenEintrag == null)
            lagerPosition.ChargenCollection.Merge(new ChargenEintrag()
            {
              Charge = resv.Charge,
              Menge = resv.MengeBasis.GetValueOrDefault()
            });
          else
            chargenEintrag.Menge += resv.MengeBasis.GetValueOrDefault();
        }
      }
      return positionCollection;
    }
    /// <summary>
    /// Each reservation sets its pallet position's quantity and is staged as a pallet reference
    /// with its place as both source and target; missing keys become 0.
    /// </summary>
    private void PrepareReservierungen(List<belnetor.Sage100.Integration.Reservierung.Items.Reservierung> resvs, Rueckmeldung rm)
    {
      foreach (belnetor.Sage100.Integration.Reservierung.Items.Reservierung resv in resvs)
      {
        PalettePosItem palPos = this._palettenManager.GetPalettePos(resv.Versandeinheit.GetValueOrDefault(), resv.Belegjahr.GetValueOrDefault(), resv.StId.GetValueOrDefault());
        palPos.SetMenge(resv.ToMengePositionItem());
        this._palettenManager.AddPalPosReference2PpsRm(palPos.ToPalPosReference(), rm, new int?(resv.PlatzID.GetValueOrDefault()), new int?(resv.PlatzID.GetValueOrDefault()), false);
        rm.GarritixProperties.ShortValues["belnetorRVBIgnoreGARRITIX"] = (short) -1;
      }
    }
    /// <summary>
    /// faBelId is the feedback's document handle and identifies the production order whose
    /// reservation is looked up.
    /// </summary>
    private void SyncWithReservation(PalettePosItem palPos, int faBelId)
    {
      MengePositionItem reservierung = this._reservierungService.GetVersandeinheitReservierung(this._man, palPos.Versandeinheit, palPos.Belegjahr, palPos.StID, faBelId);
      if (reservierung.MengeBasis <= 0M)
        return;
      palPos.SubstractMenge(reservierung, true);
    }
    /// <summary>
    /// Recalculates each place's quantity from its base quantity, then closes any gap to rm.Menge:
    /// with no places, one place is built from the feedback's place handle; otherwise the first
    /// place takes the whole difference. Example: rm.Menge 10, places sum to 8, so the first place
    /// gets 2 more and its base quantity is recalculated.
    /// </summary>
    private void SyncLagerPos(Rueckmeldung rm)
    {
      ArtikelItem data = rm.ArtikelItem(this._man);
      if (rm.Lagerplaetze == null)
        rm.Lagerplaetze = new LagerPositionCollection();
      foreach (LagerPosition lagerplaetze in rm.Lagerplaetze)
        lagerplaetze.Menge = new MengenCalculator(data).GetMenge(lagerplaetze.MengeBasis, ArtikelMengenart.Fertigung, false);
      decimal val2 = rm.Lagerplaetze.Sum<LagerPosition>((Func<LagerPosition, Decimal>) (r => r.Menge));
      if (rm.Menge == val2)
        return;
      if (!rm.Lagerplaetze.Any<LagerPosition>())
      {
        rm.Lagerplaetze.Add(new LagerPosition()
        {
          PlatzHandle = rm.LagerplatzHandle,
          Kurzbezeichnung = LagerData.LagerplatzToKurzbezeichnung(this._man, rm.LagerplatzHandle),
          Menge = rm.Menge,
          MengeBasis = new MengenCalculator(data).GetMengeBasis(rm.Menge, ArtikelMengenart.Fertigung, false)
        });
      }
      else
      {
        rm.Lagerplaetze[0].Menge += rm.Menge - val2;
        rm.Lagerplaetze[0].MengeBasis = new MengenCalculator(data).GetMengeBasis(rm.Lagerplaetze[0].Menge, ArtikelMengenart.Fertigung, false);
      }
    }
  }
}
