/*
 * Works out and reserves article availability for the positions of a sales document. Open quantity
 * is drawn first from available stock and then from producible quantity, and production orders are
 * created or changed for any shortfall. GetArtikelBestand gives a per-position view: it loads the
 * cached stock, subtracts unsaved sibling positions and, for saved positions, adds back what the
 * position itself already holds. PrepareVerfuegbarkeit sends each dirty position through
 * HandleMenge, which first releases earlier reservations and then reserves the new need,
 * collecting touched orders in _fasList. ExecuteVerfuegbarkeit needs that prepared list, links the
 * orders to the document and synchronizes them again.
 */
using Renlarex.Core.Data;
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Pps;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Bestand;
using belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Extensions;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Helpers;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Properties;
using belnetor.Shared.Data;
using Newtonsoft.Json;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Beleg = Renlarex.OfficeLine.Wawi.BelegEngine.Beleg;
using BelegPosition = Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition;
using ArtikelItem = belnetor.Shared.Data.ArtikelItem;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic
{
   /// <summary>
   /// Uses the inherited ResetCache, ArtikelStructure, _artikelBestandCacheLoaded, Errors,
   /// AddErrorAbf, ReduceSicherheitsbestand and BelegCheckMode, none of which is declared in this
   /// class.
   /// </summary>
   public class AbfVerfuegbarkeitManagerManager : AbfVerfuegbarkeitManagerBase
   {
      /// <summary>
      /// Production orders gathered during PrepareVerfuegbarkeit and read by ExecuteVerfuegbarkeit.
      /// Each prepare replaces it with a new cache, and it is null until the first prepare.
      /// JsonIgnore keeps it out of JSON serialization.
      /// </summary>
      [JsonIgnore]
      private FaBelegeCache _fasList;

      public AbfVerfuegbarkeitManagerManager()
         : base()
      {
      }

      public AbfVerfuegbarkeitManagerManager(Mandant man, Beleg beleg, Enums.BelegCheckMode belegCheckMode)
         : base(man, beleg, belegCheckMode)
      {
      }

      public override ArtikelBestandCollection GetArtikelBestand(Renlarex.OfficeLine.Engine.Mandant man, Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition belPos)
      {
         // Only positions of type 1 that carry an article number are evaluated; every other
         // position gets an empty collection.
         if (belPos.Positionstyp != (Positionstyp)1 || string.IsNullOrEmpty(belPos.Artikelnummer)) return new ArtikelBestandCollection();

         // Writes the position's width and length dimensions into the article item's user fields
         // before ArtikelStructure reads that item.
         InitIndividualData(man, belPos);
         ResetCache(man, belPos.Parent, false);

         ArtikelStructure artikelStr = ArtikelStructure(man, belPos.ArtikelItem(man), belPos.AuspraegungsHandle, PpsData.GetPpsVariante(man, belPos), belPos.Standort(), belPos.Liefertermin);
         // The reference document handle is passed to the cache only when the document has one
         // (handle above zero).
         if (belPos.Parent.HandleReferenzbeleg > 0) _artikelBestandCacheLoaded.SetIgnoreBelIdVorbestellBeleg(man, belPos.Parent.HandleReferenzbeleg);
         ArtikelBestandCollection bestand = _artikelBestandCacheLoaded.GetBestand(man, artikelStr,
                                                                                  belPos.Parent.A0Konto, 
                                                                                  belPos.Parent.Kennzeichen, 
                                                                                  ConversionHelper.ToBoolean(belPos.Parent.Belegart.UserProperties(man)["USER_PruefeAuslieferungAb"].Value));

         // For positions that KontokorrentFaKundenbezogen applies to, the available stock in the
         // result is reset before any further adjustment.
         InitIndividualKtoData(man, belPos, bestand);

         ArtikelBestandCollection returnValue;
         // The adjustments below work on the collection returned by Clone, not on the one handed
         // out by the cache.
         bestand = bestand.Clone();
         foreach (var vPos in belPos.Parent.Positionen.Where(x => x.Positionstyp == (Positionstyp)1 && x.Artikelnummer == artikelStr.ArtikelItem.Artikelnummer && x.AuspraegungsHandle == artikelStr.AuspraegungId))
         {
            // Only unsaved siblings (handle 0) that differ from this position in either collection
            // key are counted. Each one with dispo effect pulls its base quantity at its delivery
            // date. Example: stock 10 and two such siblings of 3 and 4 leave 3 for this position.
            if (vPos.Handle == 0 && (vPos.CollectionKey != belPos.CollectionKey || vPos.CollectionKeyWithoutNewHandle != belPos.CollectionKeyWithoutNewHandle))
            {
               if (vPos.MitDispoWirkung(man)) bestand.PullMenge(vPos.MengeBasis, vPos.LieferterminLoaded(man));
            }
         }

         // An unsaved position holds no reservation yet, so the adjusted stock is the answer.
         if (belPos.Handle == 0)
         {
            returnValue = bestand;
         }
         else
         {
            // A null result becomes an empty set, so the sums below are zero.
            PpsFaBelegeBedarfVerursacherSet beleg =
               PpsData.GetPpsVerursacher(man, belPos.Handle, DispositionBedarfsverursacher.Position) ?? new PpsFaBelegeBedarfVerursacherSet();

            // The part of this position already covered by production orders is given back as
            // producible quantity.
            bestand.PushProducibleMenge(belPos.Artikelnummer, belPos.AuspraegungsHandle, beleg.Sum(x => x.MengeBasisValue), belPos.LieferterminLoaded(man));

            // The rest of the open ordered quantity is given back as available. Example: 10 open
            // with 4 on production orders gives 4 producible and 6 available.
            if (belPos.MitDispoWirkung(man))
               bestand.PushAvailableBestand(belPos.Artikelnummer, belPos.AuspraegungsHandle,
                                            belPos.MengeBestelltOffen(man) - beleg.Sum(x => x.MengeBasisValue),
                                            belPos.LieferterminLoaded(man));
            
            returnValue = bestand;
         }
         return returnValue;
      }

      public override void PrepareVerfuegbarkeit(Mandant man, Beleg beleg)
      {
         // Resetting Errors and _fasList here means ExecuteVerfuegbarkeit only sees the orders
         // from this run.
         Errors.Clear();
         _fasList = new FaBelegeCache();

         if (!BasicFunctions.IgnoreVerfuegbarkeitBeleg(beleg))
         {
            // The licence check is skipped for documents that IgnoreVerfuegbarkeitBeleg accepts.
            // If it fails, the method logs and returns before any position is changed, leaving
            // _fasList empty.
            if (!BasicFunctions.Lizenzpruefung(man, null, true, Errors))
            {
               TraceLog.LogError(Errors.GetDescriptionSummary());
               return;
            }
         }

         // Clears the availability error flag on every position, not only on the dirty ones.
         beleg.Positionen.ForEach(p => p.set_UserProperty("USER_VerfuegbarkeitIstFehler", 0));

         // The dirty positions are collected before the full cache reset.
         List<BelegPosition> posList = beleg.GetDirtyVerfuegbarkeitPositionen(man, BelegCheckMode).ToList();
         ResetCache(man, beleg, true);

         foreach (BelegPosition belPos in posList)
         {
            // Skips positions whose ChargenPflicht has flag 2 set when the document's customer is
            // a batch customer.
            if (BitOperations.IsTrue((int) belPos.ChargenPflicht, 2) && AbfVerfuegbarkeitFactory.IsKundeChargen(man, beleg.A0Konto)) continue;

            //------------------------ zusaetzliche INfotextmeldungen beadenken
            if (belPos.Handle == 0 && belPos.Speicherstatus == BelegSpeicherstatus.None)
            {
               // Positions that are new and not yet stored get their special info text here;
               // InitIndividualArtikelData only handles saved ones.
               belPos.GARRITIXProperties.StringValues["abaVerfuegbarkeitInfotextSpezial"] = BelegHelper.GetSpecialInfotext(man, belPos);
            }

            // A failure on one position is recorded with AddErrorAbf and the loop goes on. Any
            // recorded error then stops the method before the safety stock and order steps.
            try
            {
               ArtikelStructure artikelStr = ArtikelStructure(man, belPos.ArtikelItem(man), belPos.AuspraegungsHandle, PpsData.GetPpsVariante(man, belPos), belPos.Standort(), belPos.Liefertermin);
               if (belPos.Parent.HandleReferenzbeleg > 0) _artikelBestandCacheLoaded.SetIgnoreBelIdVorbestellBeleg(man, belPos.Parent.HandleReferenzbeleg);
               ArtikelBestandCollection bestList = _artikelBestandCacheLoaded.GetBestand(man, artikelStr, belPos.Parent.A0Konto, belPos.Parent.Kennzeichen, ConversionHelper.ToBoolean(belPos.Parent.Belegart.UserProperties(man)["USER_PruefeAuslieferungAb"].Value));

               // Customer-specific production positions lose their available stock, so
               // HandleAbgang never pulls it for them.
               if (BelegHelper.KontokorrentFaKundenbezogen(man, belPos)) bestList.ResetAvailableBestand();

               // GetPpsVerursacher may give null here. HandleZugang and HandleAbgang treat null
               // the same as an empty set.
               HandleMenge(man, belPos, bestList, PpsData.GetPpsVerursacher(man, belPos.Handle, DispositionBedarfsverursacher.Position));
            }
            catch (Exception e)
            {
               AddErrorAbf(man, belPos, e);
            }

            // Runs for every position that was not skipped, including ones whose availability step
            // failed.
            belPos.UpdateVorgangsReferenzen();
         }
         if (Errors.Count > 0) return;

         // Safety stock is reduced for all article positions with a nonzero base quantity, not
         // just the dirty ones.
         beleg.Positionen.Where(p => p.Positionstyp == (Positionstyp)1 && p.MengeBasis != 0).ToList().ForEach(p => ReduceSicherheitsbestand(man, p));

         try
         {
            // A synchronization failure is recorded as error 25020 instead of being thrown.
            PpsHelper.SynchFertigungsAuftraege(_fasList, true);
         }
         catch (Exception e)
         {
            Errors.AppendError(25020, string.Format(Resources.ErrFertigungsauftragErzeugenLoeschenAendern, e.Message));
         }
      }

      public override void ExecuteVerfuegbarkeit(Mandant man, Beleg beleg)
      {
         try
         {
            // Does nothing when prepare has not run, returned early, or collected no production
            // orders.
            if (_fasList != null && _fasList.Any())
            {
               _fasList.Values.ForEach(fa => PpsHelper.SynchBelegVerursacher(fa, beleg));

               try
               {
                  PpsHelper.SynchFertigungsAuftraege(_fasList, false);
               }
               catch (Exception e)
               {
                  // Failures of the second synchronization are recorded as error 25020. Any other
                  // exception is logged and then rethrown unchanged.
                  Errors.AppendError(25020, String.Format(Resources.ErrFertigungsauftragErzeugenLoeschenAendern, e.Message));
               }
            }
         }
         catch (Exception e)
         {
            TraceLog.LogException(e);
            throw;
         }
      }


      /// <summary>
      /// The old reservation is released before the new one is taken, so freed quantity can cover
      /// the new need. Example: with 5 reserved before and 8 needed now, 5 are pushed back and then
      /// 8 are pulled.
      /// </summary>
      private void HandleMenge(Mandant man, BelegPosition belPos, ArtikelBestandCollection bestList, PpsFaBelegeBedarfVerursacherSet verursacher)
      {
         HandleZugang(man, belPos, belPos.MengeReservedByVerfuegbarkeit(man), bestList, verursacher);
         HandleAbgang(man, belPos, belPos.Menge2ReserveByVerfuegbarkeit(man), bestList, verursacher);
      }


      private void HandleAbgang(Mandant man, BelegPosition belPos, decimal menge, ArtikelBestandCollection bestList, PpsFaBelegeBedarfVerursacherSet verursacher)
      {
         // USER_Fertigungmenge stays 0 when stock covers the whole need or when the
         // customer-specific branch runs.
         belPos.UserProperties["USER_Fertigungmenge"].Value = 0;

         if (BelegHelper.KontokorrentFaKundenbezogen(man, belPos))
         {
            BedarfsdeckerManager.CreateBedarfsdeckerFaKundenBezogen(man, belPos);
         }
         else
         {
            // The absolute value is used, so a negative quantity reserves the same amount as a
            // positive one.
            menge = Math.Abs(menge);
            decimal available = bestList.GetAvailableBestand(belPos.Liefertermin);
            // Example: a need of 10 with 6 available pulls all 6 and leaves 4 for production. If
            // only 3 are producible, the exception reports 3 and 4.
            if (available >= menge)
            {
               bestList.PullAvailableBestand(menge, belPos.Liefertermin);
            }
            else
            {
               bestList.PullAvailableBestand(available, belPos.Liefertermin);

               menge -= available;

               decimal producible = bestList.GetProducibleMenge(belPos.Liefertermin);
               // The exception reaches the catch in PrepareVerfuegbarkeit and is recorded there
               // for this position.
               if (producible < menge) throw new OfficeLineException(string.Format(Resources.ErrMengeProduzierbarX0ArtikelX1NichtAusreichendX2, producible, menge));

               // Converts base quantities into the position's stock unit for the order quantities.
               ArtikelCalculator aCal = new ArtikelCalculator(belPos.UmrechnungsfaktorLagerME, belPos.MengeLagerNks);

               // With no existing cause entry, a new standard-variant order is created with a
               // single cause pointing at this position.
               if (verursacher == null || verursacher.Count == 0)
               {
                  Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg fa = _fasList.GetNewFaStandardVariante(man, belPos);
                  fa.VerursacherCollection = new BelegVerursacherCollection();

                  BelegVerursacher belVerursacher = new BelegVerursacher()
                                                      {
                                                         MengeBasis = menge,
                                                         Menge = aCal.CalculateMenge(menge),
                                                         VerursacherHandle = belPos.HandleNew,
                                                         ReferenzHandle = belPos.VorgangspositionsHandleNew,
                                                         VerursacherTyp = DispositionBedarfsverursacher.Position
                                                      };
                  fa.VerursacherCollection.Add(belVerursacher);

                  fa.Fertigungsmenge += aCal.CalculateMenge(menge);
                  fa.Sollmenge += aCal.CalculateMenge(menge);
                  // The target end date is the delivery date moved by AddKarenzDays;
                  // TerminierungsArt is set to 0.
                  fa.SollEndtermin = belPos.Liefertermin.AddKarenzDays(man, belPos.Artikelnummer, true);
                  fa.TerminierungsArt = 0;
               }
               else
               {
                  // Only the first cause item is extended. First throws if that order has no
                  // matching position entry.
                  PpsFaBelegeBedarfVerursacherItem verItem = verursacher[0];
                  Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg fa = _fasList.GetFa(man, verItem.BelID);
                  BelegVerursacher belVerursacher = fa.VerursacherCollection.First(x => x.VerursacherHandle == verItem.VerursacherID
                                                                                        && x.VerursacherTyp == DispositionBedarfsverursacher.Position);
                  belVerursacher.MengeBasis += menge;
                  belVerursacher.Menge += aCal.CalculateMenge(menge);

                  fa.Fertigungsmenge += aCal.CalculateMenge(menge);
                  fa.Sollmenge += aCal.CalculateMenge(menge);
               }
               // The produced share is stored on the position and taken off the producible
               // quantity.
               belPos.UserProperties["USER_Fertigungmenge"].Value = menge;
               bestList.PullProducibleMenge(menge, belPos.Liefertermin);
            }
         }
      }

      private void HandleZugang(Mandant man, BelegPosition belPos, decimal menge, ArtikelBestandCollection bestList, PpsFaBelegeBedarfVerursacherSet verursacher)
      {
         menge = Math.Abs(menge);

         // With no production order behind the position, the whole released quantity goes back to
         // available stock.
         if (verursacher == null || verursacher.Count == 0)
         {
            bestList.PushAvailableBestand(belPos.Artikelnummer, belPos.AuspraegungsHandle, menge, belPos.Liefertermin);
         }
         else
         {
            // Orders are reduced in the order given. Example: releasing 7 against entries of 5 and
            // 4 removes the first entry fully and then takes 2 from the second; with only the
            // first entry, the last 2 go back as available.
            foreach (PpsFaBelegeBedarfVerursacherItem verItem in verursacher)
            {
               Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg beleg = _fasList.GetFa(man, verItem.BelID);
               BelegVerursacher belVerursacher = beleg.VerursacherCollection.First(x => x.VerursacherHandle == verItem.VerursacherID & x.VerursacherTyp == DispositionBedarfsverursacher.Position);

               // The entry covers the rest, so the order and its cause are reduced by exactly the
               // remaining quantity.
               if (verItem.MengeBasisValue >= menge)
               {
                  ArtikelCalculator aCal = new ArtikelCalculator(belPos.UmrechnungsfaktorLagerME, belPos.MengeLagerNks);

                  beleg.Fertigungsmenge -= aCal.CalculateMenge(menge);
                  beleg.Sollmenge -= aCal.CalculateMenge(menge);

                  belVerursacher.Menge -= aCal.CalculateMenge(menge);
                  belVerursacher.MengeBasis -= menge;

                  bestList.PushProducibleMenge(belPos.Artikelnummer, belPos.AuspraegungsHandle, menge, belPos.LieferterminLoaded(man));

                  menge = 0;
               }
               else
               {
                  // The entry is smaller than the rest, so its whole quantity is taken off the
                  // order and its cause.
                  beleg.Fertigungsmenge -= verItem.MengeLagerValue;
                  beleg.Sollmenge -= verItem.MengeLagerValue;

                  belVerursacher.Menge -= verItem.MengeLagerValue;
                  belVerursacher.MengeBasis -= verItem.MengeBasisValue;

                  bestList.PushProducibleMenge(belPos.Artikelnummer, belPos.AuspraegungsHandle, verItem.MengeBasisValue, belPos.LieferterminLoaded(man));

                  menge -= verItem.MengeBasisValue;
               }

               if (menge == 0)
               {
                  break;
               }
            }
            // Quantity beyond all production orders goes back to available stock.
            if (menge > 0) bestList.PushAvailableBestand(belPos.Artikelnummer, belPos.AuspraegungsHandle, menge, belPos.LieferterminLoaded(man));
         }
      }

      private void InitIndividualData(Mandant man, BelegPosition belPos)
      {
         // Width and length are written first, then the article-level info text check runs.
         InitMengenFormelBreite(man, belPos);
         InitMengenFormelLaenge(man, belPos);
         InitIndividualArtikelData(man, belPos);
      }

      private void InitIndividualKtoData(Mandant man, BelegPosition belPos, ArtikelBestandCollection bestList)
      {
         if (!BelegHelper.KontokorrentFaKundenbezogen(man, belPos)) return;
         bestList.ResetAvailableBestand();
      }

      private void InitIndividualArtikelData(Mandant man, BelegPosition belPos)
      {
         // Only saved positions are checked, and only articles whose user fields include
         // USER_Lieferkennzeichen.
         if (belPos.Handle == 0) return;
         if (belPos.ArtikelItem(man).UserDefinedFields == null) return;
         if (!belPos.ArtikelItem(man).UserDefinedFields.Contains("USER_Lieferkennzeichen")) return;
         // The values "3" and "9" set the not-deliverable info text; any other value leaves the
         // text unchanged.
         switch (ConversionHelper.ToString(belPos.ArtikelItem(man).UserDefinedFields["USER_Lieferkennzeichen"].Value))
         {
            case "3":
            case "9":
               belPos.GARRITIXProperties.StringValues["abaVerfuegbarkeitInfotextSpezial"] = Resources.ErrPrimaveraArtikelNichtLieferbarNichtImProgramm;
               break;
         }
      }

      /// <summary>
      /// Finds the position of the width token in the formula and takes the dimension at the same
      /// index. Example: "[Laenge]*[Breite]" split on ']' gives "[Laenge", "*[Breite" and "", so
      /// index 1; dimensions "2;0.5" set USER_Breite to 0.5.
      /// </summary>
      private void InitMengenFormelBreite(Mandant man, BelegPosition belPos)
      {
         if (!belPos.HandelsmengeBerechnung.Contains("[Breite]")) return;
         ArtikelItem artItem = belPos.ArtikelItem(man);
         if (!artItem.UserDefinedFields.Contains("USER_Breite")) return;
         string[] formelSplit = belPos.HandelsmengeBerechnung.Split(new char[] {']'});

         int i = 0;
         while (i <= formelSplit.Count() - 1)
         {
            // Only the first segment that contains "Breite" is used; the loop ends there whether
            // or not a value is written.
            if (!formelSplit[i].Contains("Breite")) {i++; continue;}

            string[] dimSplit = belPos.HandelsmengeDimensionen.Split(new char[] {';'});

            // Nothing is written when the list has fewer dimensions than the index.
            if (dimSplit.Length > i) artItem.UserDefinedFields["USER_Breite"].Value = ConversionHelper.ToDecimal(dimSplit[i]);
            break;
         }
      }

      private void InitMengenFormelLaenge(Mandant man, BelegPosition belPos)
      {
         // Works like InitMengenFormelBreite but also accepts the "[#U_Laenge#]" token. Example:
         // "[#U_Laenge#]" splits into "[#U_Laenge#" and "", so index 0 takes the first dimension.
         if (!belPos.HandelsmengeBerechnung.Contains("[Laenge]") && !belPos.HandelsmengeBerechnung.Contains("[#U_Laenge#]")) return;
         ArtikelItem artItem = belPos.ArtikelItem(man);
         if (!artItem.UserDefinedFields.Contains("USER_Laenge")) return;
         string[] formelSplit = belPos.HandelsmengeBerechnung.Split(new char[] {']'});

         int i = 0;
         while (i <= formelSplit.Count() - 1)
         {
            if (!formelSplit[i].Contains("Laenge")) {i++; continue;}

            string[] dimSplit = belPos.HandelsmengeDimensionen.Split(new char[] {';'});

            if (dimSplit.Length > i) artItem.UserDefinedFields["USER_Laenge"].Value = ConversionHelper.ToDecimal(dimSplit[i]);
            break;
         }
      }




   }
}
