/*
 * Checks and books batch-bound stock for the positions of a document, adding a per-article batch
 * cache on top of the inherited article stock cache. PrepareVerfuegbarkeit resets both caches. It
 * then processes each dirty position that passes the batch flag test: HandleZugang gives back the
 * open ordered quantity, and HandleAbgang claims the current quantity, either from one batch that
 * can cover it or by creating or enlarging a production order held in _fasList.
 * ExecuteVerfuegbarkeit later links those orders to the document and synchronises them again.
 * GetArtikelBestand works on clones to report what one position could still get.
 */
using Renlarex.Core.Data;
using System;
using System.Linq;
using System.Collections.Generic;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Helpers;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Extensions;
using Newtonsoft.Json;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Shared;
using belnetor.Shared.Data;
using ArtikelItem = belnetor.Shared.Data.ArtikelItem;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Bestand;
using belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Properties;
using FaBeleg = Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg;
using BelegVerursacher = Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegVerursacher;
using BelegVerursacherCollection = Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegVerursacherCollection;


namespace belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic
{
   /// <summary>
   /// Only the three-argument constructor creates the batch cache; PrepareVerfuegbarkeit creates a
   /// new one on every run that has dirty positions.
   /// </summary>
   public class AbfVerfuegbarkeitChargenManagerManager : AbfVerfuegbarkeitManagerManager
   {
      /// <summary>
      /// Batch stock keyed by article number and variant id. HandleZugang and HandleAbgang change
      /// it in place, so all positions of one preparation run draw on the same batch quantities.
      /// </summary>
      private ChargenBestandCache _chargenBestand;
      /// <summary>
      /// Production orders touched while preparing. The collection is recreated at the start of
      /// PrepareVerfuegbarkeit and read again by ExecuteVerfuegbarkeit. The attribute keeps it out
      /// of Newtonsoft JSON serialisation.
      /// </summary>
      [JsonIgnore]
      private FaBelegeCache _fasList;

      public AbfVerfuegbarkeitChargenManagerManager()
      {
      }

      public AbfVerfuegbarkeitChargenManagerManager(Mandant man, Beleg beleg, Enums.BelegCheckMode belegCheckMode) : base(man, beleg, belegCheckMode)
      {
         _chargenBestand = new ChargenBestandCache();
      }

      /// <summary>
      /// Returns an empty collection for non-article positions or a blank article number. Otherwise
      /// it returns a list in which every entry has the same available quantity, capped by the
      /// largest single batch. Example: 50 available and batches of 20 and 35 give 35 on every
      /// entry.
      /// </summary>
      public override ArtikelBestandCollection GetArtikelBestand(Mandant man, BelegPosition belPos)
      {
         if ((((belPos.Positionstyp != Positionstyp.Artikel) || (string.IsNullOrEmpty(belPos.Artikelnummer)))))
            return new ArtikelBestandCollection();

         ArtikelStructure artikelStr = ArtikelStructure(man, belPos.ArtikelItem(man), belPos.AuspraegungsHandle, PpsData.GetPpsVariante(man, belPos), belPos.Standort(), belPos.Liefertermin);

         // A positive reference document handle is registered with the loaded cache as one to
         // ignore, before stock is read for this article.
         if (belPos.Parent.HandleReferenzbeleg > 0)
            _artikelBestandCacheLoaded.SetIgnoreBelIdVorbestellBeleg(man, belPos.Parent.HandleReferenzbeleg);
         // Works on the result of Clone rather than on the cached list. The document type's user
         // property USER_PruefeAuslieferungAb supplies the last argument.
         ArtikelBestandCollection cloneOrgBestList = _artikelBestandCacheLoaded.GetBestand(man, artikelStr, belPos.Parent.A0Konto, belPos.Parent.Kennzeichen, belPos.Parent.Belegart.UserProperties(man)["USER_PruefeAuslieferungAb"].Value.ToBoolean()).Clone();

         if (0 == cloneOrgBestList.Count)
            return cloneOrgBestList;

         // The available quantity at the first entry's date becomes the upper bound passed to the
         // batch loading.
         var maxAvailableMenge = cloneOrgBestList.GetAvailableBestand(cloneOrgBestList[0].Datum);

         MengePositionItemCollection cloneOrgChargenList = _chargenBestand.GetBestand(man, artikelStr.ArtikelItem, artikelStr.AuspraegungId, maxAvailableMenge, belPos.Parent.A0Konto).Clone();

         decimal maxCharge = 0;

         // With no batches, maxCharge stays 0, so the available quantity is set to 0 unless it is
         // already below zero.
         if (cloneOrgChargenList.Count > 0)
            maxCharge = cloneOrgChargenList.Max(x => x.MengeBasis);

         if (maxCharge < maxAvailableMenge)
            maxAvailableMenge = maxCharge;

         // Each entry is replaced by a copy that carries the capped quantity in both the current
         // and the loaded available fields, with LastWirkung reset to 0.
         var maxBestList = cloneOrgBestList.Select(x =>
         {
            var y = x.Clone();
            y.AvailableBestand = maxAvailableMenge;
            y.LastWirkung = 0;
            y.AvailableBestandLoaded = maxAvailableMenge;
            return y;
         })
            .ToList();

         cloneOrgBestList.Clear();
         cloneOrgBestList.AddRange(maxBestList);

         // Other unsaved positions (Handle 0) of the same article and variant that differ from
         // belPos in either collection key are deducted. If one batch covers the quantity, it
         // comes out of availability and batches. Otherwise it comes out of the producible
         // quantity at that position's delivery date.
         foreach (BelegPosition belPosClone in belPos.Parent.Positionen
            .Where(x => (x.Positionstyp == Positionstyp.Artikel) && (x.Artikelnummer == artikelStr.ArtikelItem.Artikelnummer) && (x.AuspraegungsHandle == artikelStr.AuspraegungId) && ((x.Handle == 0) && ((x.CollectionKey != belPos.CollectionKey) || (x.CollectionKeyWithoutNewHandle != belPos.CollectionKeyWithoutNewHandle)))))
         {
            if (cloneOrgChargenList.CanPullOneCharge(belPosClone.MengeBasis))
            {
               cloneOrgBestList.PullAvailableBestand(belPosClone.MengeBasis, cloneOrgBestList[0].Datum);
               cloneOrgChargenList.PullMengeOneCharge(belPosClone.MengeBasis);
            }
            else
               cloneOrgBestList.PullProducibleMenge(belPosClone.MengeBasis, belPosClone.Liefertermin.Date);
         }
         // A position with Handle 0 has no earlier booking to give back, so the result is returned
         // here.
         if (belPos.Handle == 0)
            return cloneOrgBestList;

         // For a saved position, its own earlier booking is added back, so its quantity is not
         // counted against itself.
         MengePositionItemCollection reservedVerfuegbareChargen = belPos.ReservedVerfuegbareChargen();

         if (reservedVerfuegbareChargen == null)
         {
            PpsFaBelegeBedarfVerursacherSet verursacher = PpsData.GetPpsVerursacher(man, belPos.Handle, DispositionBedarfsverursacher.Fertigungsauftrag);

            // With no production order causer, the whole open quantity is pushed back as
            // producible. Otherwise the open quantity less the causer quantities is pushed back.
            if ((verursacher == null || (verursacher.Count == 0)))
               cloneOrgBestList.PushProducibleMenge(belPos.Artikelnummer, belPos.AuspraegungsHandle, belPos.MengeBestelltOffen(man), belPos.LieferterminLoaded(man));

            // Example: an open quantity of 10 with causers of 4 and 3 pushes 3 back as producible.
            // With no causers, the full 10 was already pushed above.
            if (verursacher == null)
               verursacher = new PpsFaBelegeBedarfVerursacherSet();

            if (verursacher.Count > 0)
               cloneOrgBestList.PushProducibleMenge(belPos.Artikelnummer, belPos.AuspraegungsHandle, (belPos.MengeBestelltOffen(man) - verursacher.Sum(x => x.MengeBasisValue)), belPos.LieferterminLoaded(man));
         }
         else
         {
            // Reserved batches go back into the cloned batch list, and the open quantity goes back
            // into available stock.
            cloneOrgChargenList.Merge(reservedVerfuegbareChargen);
            cloneOrgBestList.PushAvailableBestand(belPos.Artikelnummer, belPos.AuspraegungsHandle, belPos.MengeBestelltOffen(man), belPos.LieferterminLoaded(man));
         }
         return cloneOrgBestList;
      }

      public override void PrepareVerfuegbarkeit(Mandant man, Beleg beleg)
      {
         // Each call starts with empty Errors and a new production order cache. The licence check
         // is skipped for documents the helper marks as ignored. A failed check logs and returns
         // before any stock is read.
         Errors.Clear();
         _fasList = new FaBelegeCache();

         if (!BasicFunctions.IgnoreVerfuegbarkeitBeleg(beleg))
         {
            if (!BasicFunctions.Lizenzpruefung(man, null, true, Errors))
            {
               TraceLog.LogError(Errors.GetDescriptionSummary());
               return;
            }
         }

         // Only positions reported dirty for the current check mode are handled. With none, the
         // method returns with an empty _fasList and leaves the stock caches untouched.
         var siBelPos = beleg.GetDirtyVerfuegbarkeitPositionen(man, BelegCheckMode).ToList();
         if (!(siBelPos.Any()))
            return;

         // The caches are reset only when there is work. The batch cache is rebuilt, so quantities
         // consumed in a previous run do not carry over.
         ResetCache(man, beleg, true);
         _chargenBestand = new ChargenBestandCache();

         foreach (BelegPosition belPos in siBelPos)
         {
            // Positions whose ChargenPflicht value fails the bit test with 2 are skipped and get
            // no booking.
            if (!BitOperations.IsTrue(belPos.ChargenPflicht, 2))
               continue;

            // Exceptions per position are turned into messages whose severity follows CheckType,
            // so the remaining positions are still processed. Other CheckType values record
            // nothing.
            try
            {
               ArtikelStructure artikelStr = ArtikelStructure(man, belPos.ArtikelItem(man), belPos.AuspraegungsHandle, PpsData.GetPpsVariante(man, belPos), belPos.Standort(), belPos.Liefertermin);
               if (belPos.Parent.HandleReferenzbeleg > 0)
                  _artikelBestandCacheLoaded.SetIgnoreBelIdVorbestellBeleg(man, belPos.Parent.HandleReferenzbeleg);

               ArtikelBestandCollection bestList = _artikelBestandCacheLoaded.GetBestand(man, artikelStr, belPos.Parent.A0Konto, belPos.Parent.Kennzeichen, belPos.Parent.Belegart.UserProperties(man)["USER_PruefeAuslieferungAb"].Value.ToBoolean());
               // The same causer set is passed to both the give-back and the claim step.
               HandleMenge(man, belPos, bestList, PpsData.GetPpsVerursacher(man, belPos.Handle, DispositionBedarfsverursacher.Fertigungsauftrag));
            }
            catch (Exception ex)
            {
               string errMess = string.Format(Resources.ErrBelegPositionMengeNichtVerfuegbarAbf, belPos.Artikelnummer, belPos.Positionsnummer, belPos.Menge, ex.Message);
               switch (CheckType)
               {
                  case Enums.PruefungVerfuegbarkeit.Hinweismeldung:
                     TraceLog.LogWarning(errMess);
                     Errors.AppendWarning(25020, errMess);
                     break;
                  case Enums.PruefungVerfuegbarkeit.Fehlermeldung:
                  case Enums.PruefungVerfuegbarkeit.Liefertermin:
                     TraceLog.LogError(errMess);
                     Errors.AppendError(25020, errMess);
                     break;
               }
            }
         }

         try
         {
            // All production orders collected for the run are synchronised once with the flag set
            // to true. A failure is recorded as error 25020 and is not thrown.
            PpsHelper.SynchFertigungsAuftraege(_fasList, true);
         }
         catch (Exception ex)
         {
            TraceLog.LogException(ex);
            Errors.AppendError(25020, string.Format(Resources.ErrFertigungsauftragErzeugenLoeschenAendern, ex.Message));
         }
      }

      public override void ExecuteVerfuegbarkeit(Mandant man, Beleg beleg)
      {
         try
         {
            // With a null _fasList, linking and synchronisation get no collection to work on.
            // Synchronisation failures become error entries, while any other exception is logged
            // and rethrown.
            _fasList?.Values.ForEach(fa => PpsHelper.SynchBelegVerursacher(fa, beleg));

            try
            {
               PpsHelper.SynchFertigungsAuftraege(_fasList, false);
            }
            catch (Exception ex2)
            {
               Errors.AppendError(25020, string.Format(Resources.ErrFertigungsauftragErzeugenLoeschenAendern, ex2.Message));
            }
         }
         catch (Exception ex)
         {
            TraceLog.LogException(ex);
            throw;
         }
      }

      private void HandleMenge(Mandant man, BelegPosition belPos, ArtikelBestandCollection bestList, PpsFaBelegeBedarfVerursacherSet verursacher)
      {
         // The order matters: the old open quantity is given back first, so the new base quantity
         // can reuse the batches and production order quantity freed by it.
         HandleZugang(man, belPos, belPos.MengeBestelltOffen(man), bestList, verursacher);
         HandleAbgang(man, belPos, belPos.MengeBasis, bestList, verursacher);
      }

      private void HandleZugang(Mandant man, BelegPosition belPos, decimal menge, ArtikelBestandCollection bestList, PpsFaBelegeBedarfVerursacherSet verursacher)
      {
         // The sign is dropped, so a negative quantity is handled like its positive value.
         menge = System.Math.Abs(menge);
         MengePositionItemCollection reservedVerfuegbareChargen = belPos.ReservedVerfuegbareChargen();

         // Without causers, only a reserved batch is given back. Its first entry is cloned with
         // menge as its quantity and merged into the shared batch cache. If that key is not cached
         // yet, it is loaded with a bound of 0.
         if ((verursacher == null || (verursacher.Count == 0)))
         {
            if ((reservedVerfuegbareChargen != null && (reservedVerfuegbareChargen.Count > 0)))
            {
               MengePositionItem chargenList = reservedVerfuegbareChargen[0].Clone();
               chargenList.MengeBasis = menge;
               _chargenBestand.GetBestand(man, belPos.ArtikelItem(man), belPos.AuspraegungsHandle, 0, belPos.Parent.A0Konto).Merge(chargenList);
               bestList.PushAvailableBestand(belPos.Artikelnummer, belPos.AuspraegungsHandle, menge, belPos.LieferterminLoaded(man));
            }
            return;
         }

         // The open quantity is taken off the causers in turn. Example: menge 10 with causers of 6
         // and 8. The first (6 < 10) loses all of its quantity, leaving 4. The second (8 >= 4)
         // loses 4, then the loop stops.
         foreach (var verItem in verursacher)
         {
            // The order is fetched through _fasList, the collection later handed to both
            // synchronisation calls.
            FaBeleg fa = _fasList.GetFa(man, verItem.BelID);

            //Bestimmung des zugehoerigen Verursachers
            BelegVerursacher nVerursacher = fa.VerursacherCollection
               .First(x => x.VerursacherHandle == verItem.VerursacherID && (x.VerursacherTyp == DispositionBedarfsverursacher.Fertigungsauftrag));

            if (verItem.MengeBasisValue >= menge)
            {
               // The calculator converts the base quantity into the stock unit using the
               // conversion factor and decimal places. The order and the causer quantity are
               // reduced in stock units, and MengeBasis in base units.
               var calc = new ArtikelCalculator(belPos.UmrechnungsfaktorLagerME, belPos.MengeLagerNks);
               fa.Fertigungsmenge -= calc.CalculateMenge(menge);
               fa.Sollmenge -= calc.CalculateMenge(menge);
               nVerursacher.Menge -= calc.CalculateMenge(menge);
               nVerursacher.MengeBasis -= menge;
               bestList.PushProducibleMenge(belPos.Artikelnummer, belPos.AuspraegungsHandle, menge, belPos.LieferterminLoaded(man));
               menge = 0;
               // Once the whole remainder is covered by one causer, the position's production
               // quantity property is set to 0. In the other branch it is reduced by that causer's
               // base quantity.
               belPos.UserProperties["USER_Fertigungmenge"].Value = 0;
            }
            else
            {
               fa.Fertigungsmenge -= verItem.MengeLagerValue;
               fa.Sollmenge -= verItem.MengeLagerValue;
               nVerursacher.Menge -= verItem.MengeLagerValue;
               nVerursacher.MengeBasis -= verItem.MengeBasisValue;
               bestList.PushProducibleMenge(belPos.Artikelnummer, belPos.AuspraegungsHandle, verItem.MengeBasisValue, belPos.LieferterminLoaded(man));
               menge -= verItem.MengeBasisValue;
               belPos.UserProperties["USER_Fertigungmenge"].Value = belPos.UserProperties["USER_Fertigungmenge"].Value.ToDecimal() - verItem.MengeBasisValue;
            }

            if (menge == 0)
               break;
         }

         //Wenn mehr zugegangen ist, als verarbeitet wurde, muss das auch im Bestand vermerkt werden.
         if (menge > 0)
            bestList.PushProducibleMenge(belPos.Artikelnummer, belPos.AuspraegungsHandle, menge, belPos.LieferterminLoaded(man));
      }

      private void HandleAbgang(Mandant man, BelegPosition belPos, decimal menge, ArtikelBestandCollection bestList, PpsFaBelegeBedarfVerursacherSet verursacher)
      {
         // Claims the position's base quantity, either from one batch or as production. If the
         // producible quantity is too small, it throws OfficeLineException, which
         // PrepareVerfuegbarkeit turns into a message.
         menge = System.Math.Abs(menge);
         // Hier wird der verfügbare Bestand benötigt: BestandVerfuegbarAm (Lieferterminsbestand)
         decimal availableBestand = bestList.GetAvailableBestand(belPos.Liefertermin);
         // The available quantity at the delivery date bounds only the first load for this key. If
         // an earlier position loaded it, the stored list is reused.
         MengePositionItemCollection chargenBestand = _chargenBestand.GetBestand(man, belPos.ArtikelItem(man), belPos.AuspraegungsHandle, availableBestand, belPos.Parent.A0Konto);

         if (chargenBestand.CanPullOneCharge(menge))
         {
            // The first batch with enough quantity is chosen, and Peek is applied to the cached
            // item. A clone of that item then becomes the position's only reserved batch.
            var chargenBestandItem = chargenBestand.First(x => x.MengeBasis >= menge);
            chargenBestandItem.Peek(menge);

            MengePositionItemCollection reservedVerfuegbareChargen = belPos.ReservedVerfuegbareChargen();

            reservedVerfuegbareChargen.Clear();
            reservedVerfuegbareChargen.Add(chargenBestandItem.Clone());

            bestList.PullAvailableBestand(menge, belPos.Liefertermin);
         }
         else
         {
            // The producible quantity at the delivery date must cover the whole amount. A partial
            // batch claim is never combined with production.
            var producableBestand = bestList.GetProducibleMenge(belPos.Liefertermin);
            if (producableBestand < menge)
               throw new OfficeLineException(string.Format(Resources.ErrMengeProduzierbarX0ArtikelX1NichtAusreichendX2, producableBestand, belPos.Artikelnummer, menge));

            var calc = new ArtikelCalculator(belPos.UmrechnungsfaktorLagerME, belPos.MengeLagerNks);

            if ((verursacher == null || (verursacher.Count == 0)))
            {
               // Without causers, a new standard-variant production order is created with one
               // causer for this position, sized to menge in stock units. Its target end date is
               // the delivery date passed through AddKarenzDays, and TerminierungsArt is set to 0.
               FaBeleg fa = _fasList.GetNewFaStandardVariante(man, belPos);

               fa.VerursacherCollection = new BelegVerursacherCollection();
               var assignedVerursacher
                  = new BelegVerursacherMitUid
                  {
                     MengeBasis = menge,
                     Menge = calc.CalculateMenge(menge),
                     VerursacherHandle = belPos.HandleNew,
                     ReferenzHandle = belPos.VorgangspositionsHandleNew,
                     VerursacherTyp = DispositionBedarfsverursacher.Fertigungsauftrag,
                     Uuid = belPos.BelPosUuid()
                  };
               fa.VerursacherCollection.Add(assignedVerursacher);
               fa.Fertigungsmenge += calc.CalculateMenge(menge);
               fa.Sollmenge += calc.CalculateMenge(menge);
               fa.SollEndtermin = belPos.Liefertermin.AddKarenzDays(man, belPos.Artikelnummer, true);
               fa.TerminierungsArt = 0;
            }
            else
            {
               // With existing causers, only the first causer and its production order are
               // enlarged by menge.
               var verItem = verursacher[0];
               FaBeleg fa = _fasList.GetFa(man, verItem.BelID);

               //Bestimmung des zugehoerigen Verursachers
               BelegVerursacher nVerursacher = fa.VerursacherCollection
                  .First(x => x.VerursacherHandle == verItem.VerursacherID && (x.VerursacherTyp == DispositionBedarfsverursacher.Fertigungsauftrag));

               nVerursacher.MengeBasis += menge;
               nVerursacher.Menge += calc.CalculateMenge(menge);
               fa.Fertigungsmenge += calc.CalculateMenge(menge);
               fa.Sollmenge += calc.CalculateMenge(menge);
            }

            // The production quantity property holds exactly the claimed amount. That amount is
            // then pulled from the producible stock at the delivery date.
            belPos.UserProperties["USER_Fertigungmenge"].Value = menge;
            bestList.PullProducibleMenge(menge, belPos.Liefertermin);
         }
      }

      /// <summary>
      /// Dictionary from article number and variant id to the available batch list. Account and
      /// bound are used only on the first load for a key. Example: a first call with bound 30 and a
      /// later call with 100 both return the list loaded with 30.
      /// </summary>
      private class ChargenBestandCache : Dictionary<string, MengePositionItemCollection>
      {
         public ChargenBestandCache()
         {
         }

         public MengePositionItemCollection GetBestand(Mandant man, ArtikelItem artikel, int auspraegungId, decimal maxPossibleMenge, string kunde)
         {
            // The key ignores the account and the bound, so different customers share one entry
            // within a run.
            var id = $"{artikel.Artikelnummer}::{auspraegungId}";
            if (ContainsKey(id))
               return this[id];

            Add(id, ChargenBestandData.GetAvailableBestand(man, artikel, auspraegungId, kunde, null, maxPossibleMenge));
            return this[id];
         }
      }
   }
}
