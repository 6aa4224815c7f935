/*
 * Routes customizing events raised by the host to the reservation logic for sales documents,
 * production orders, feedback postings and stock bookings. Entry switches on the event's list id,
 * casts the context to the type that event supplies, and passes the mandant and document to static
 * data classes or to GarritixProxyHandler. A sales save runs in two stages: the before-save
 * handler fills and validates reservations and can stop the save through DoNotSave, and the
 * after-save handler makes reservations permanent, saves them, recalculates future stock and
 * removes temporary entries. Stock bookings share a flag in the mandant's ParameterBag between
 * their before and after events. Every exception inside Entry is logged and rethrown.
 */
using System;
using System.Linq;

using belnetor.Sage100.Reservierungen.RealTimeData.ServiceCalls;
using belnetor.Sage100.Reservierungen.Helper;
using belnetor.Sage100.Integration.Logging;

using belnetor.Sage100.Integration.Reservierung;
using belnetor.Sage100.Integration.Reservierung.Const;
using belnetor.Sage100.Integration.Reservierung.Data;
using belnetor.Sage100.Integration.Reservierung.Helper;
using belnetor.Sage100.Integration.Reservierung.Items;

using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;

using Fa = Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Rm = Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using GarritixListId = Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId;
using ReservierungWirkung = belnetor.Sage100.Integration.Reservierung.Const.Enums.ReservierungWirkung;

namespace belnetor.Sage100.Reservierungen.GARRITIX
{
   /// <summary>
   /// Holds no fields and all helpers are static, so the only state carried from one event to the
   /// next is the flag kept in the mandant's ParameterBag.
   /// </summary>
   public class GarritixHandler : IGarritixCallback
   {
      /// <summary>
      /// Returns true for every list id that has a case, and false only when the default branch
      /// does not match "AA". A failed validation is signalled through the context, not through the
      /// return value.
      /// </summary>
      public bool Entry(IGarritixContext context)
      {
         try
         {
            switch (context.ListId)
            {
               // Lagerbestand neu berechnen -> Ausgang und Reservierungsmenge
               case UC.VkLagerbestandUpdate:
                  {
                     // The `?? throw` turns a context of the wrong type into an ArgumentException,
                     // which the outer catch logs and rethrows to the host.
                     var ctx = (context as GarritixContextBeleg) ?? throw new ArgumentException("ctx");

                     ZukunftigerLagerBestandData.UpdateReservierungenAbf(ctx.Mandant, ctx.Beleg);

                     return true;
                  }

               // VK Belege laden
               case UC.VkBelegLoad:
                  {
                     var ctx = (context as GarritixContextBeleg) ?? throw new ArgumentException("ctx");

                     return HandleVkBelegLoad(ctx);
                  }

               // VK Belege speichern
               case UC.VkBelegSave:
                  {
                     var ctx = context as GarritixContextBelegBeforeSave;

                     return HandleBelegBeforeSave(ctx);
                  }

               case UC.VkBelegAfterSave:
                  {
                     var ctx = (context as GarritixContextBeleg) ?? throw new ArgumentException("ctx");

                     return HandleVkBelegSave(ctx);
                  }

               // VK Belegposition löschen
               case UC.VkBelegPositionDelete:
                  {
                     var ctx = (context as GarritixContextBelegPosition) ?? throw new ArgumentException("ctx");

                     return HandleVkBelegPositionClear(ctx);
                  }

               // VK Beleg aus Angebot übernehmen 
               case UC.AngebotObernehmen:
                  {
                     var ctx = (context as GarritixContextBelegPosition) ?? throw new ArgumentException("ctx");

                     ReservierungDataAbf.Transform(ctx.Mandant, ctx.BelegPosition);

                     return true;
                  }

               // VK Beleg Position löschen - Abf
               case UC.VkBelegPositionAbfsDelete:
                  {
                     var ctx = (context as GarritixContextBelegPosition) ?? throw new ArgumentException("ctx");

                     ReservierungDataAbf.Delete(ctx.Mandant, ctx.BelegPosition);

                     return true;
                  }

               // VK Belegproxy laden
               case UC.ProxyVerkaufsBelegLoad:
                  {
                     // The proxy branches pass the raw context on and the proxy handler interprets
                     // it; these three always report true, while the container branches below
                     // return the handler's own result.
                     GarritixProxyHandler.HandleVkBelegProxyAfterLoad(context);
                     return true;
                  }

               // VK Belegproxy Service call
               case UC.ProxyBelegServiceCall:
                  {
                     GarritixProxyHandler.HandleBelegProxyServiceCall(context);
                     return true;
                  }

               // Belegproxy DTO´s aufbauen, Allgemein
               case UC.ProxyVkBelegTransformReservierung:
                  {
                     GarritixProxyHandler.HandleVkBelegProxyAfterTransform(context);
                     return true;
                  }

               case UC.VkBelegProxyPositionCleanerReservierung:
                  {
                     return GarritixProxyHandler.BelegToContainer(context);
                  }

               case UC.VkBelegProxyPositionCleanerReservierungPos:
                  {
                     return GarritixProxyHandler.BelegPositionToContainer(context);
                  }




               // pps Belegproxy DTO´s aufbauen, Allgemein
               case UC.ProxyPpsBelegTransformReservierung:
                  {
                     return GarritixProxyHandler.ContainerToBeleg(context);
                  }

               case UC.ProxyPpsBelegPositionTransformReservierung:
                  {
                     return GarritixProxyHandler.ContainerToBelegPosition(context);
                  }

               // Fertigungsbeleg nach Laden ohne Positionen behandeln
               case UC.FaBelegLoadWobeiOhne:
                  {
                     var ctx = (context as Fa.GarritixContextBeleg) ?? throw new ArgumentException("ctx");

                     FaBelegServiceCalls.FertigungsbelegLoad(ctx.Mandant, ctx.Beleg);

                     return true;
                  }

               // PPS Fertigungsbelege speichern
               case UC.FaBelegSave:
                  {
                     var ctx = (context as Fa.GarritixContextSave) ?? throw new ArgumentException("ctx");

                     return HandlePpsBelegSave(ctx.Mandant, ctx.Beleg);
                  }


               // VK Fertigungsbelege löschen
               case UC.FaBelegDelete:
                  {
                     var ctx = (context as Fa.GarritixContextBeleg) ?? throw new ArgumentException("ctx");

                     // Removes the production reservations for the whole document, identified by
                     // its BelegHandle.
                     ReservierungDataPpsFa.Delete(ctx.Mandant, ctx.Beleg.BelegHandle, 0);

                     return true;
                  }

               // VK Fertigungsbelege recovern
               case UC.FaBelegUnDelete:
                  {
                     var ctx = (context as Fa.GarritixContextBeleg) ?? throw new ArgumentException("ctx");
                     // A restored production document gets its reservations un-flagged as deleted
                     // only when this mandant property converts to true; otherwise nothing changes
                     // and the event still counts as handled.
                     if (ConversionHelper.ToBoolean(ctx.Mandant.PropertyManager.GetValue(250209316)))
                        ReservierungDataPpsFa.UpdateGeloescht(ctx.Mandant, ctx.Beleg.BelegHandle, 0, true);

                     return true;
                  }

               // Fertigungsmaterialeinlastung
               case UC.FaZuMaterialeinlastungStart:
                  {
                     var ctx = (context as Rm.GarritixContextParameterBag) ?? throw new ArgumentException("ctx");
                     // The production document is read from the parameter bag under the key
                     // "FABeleg" and passed to Einlasten as given.
                     Fa.Beleg fa = ctx.Bag.ObjectValues["FABeleg"] as Fa.Beleg;

                     ReservierungDataPpsFa.Einlasten(ctx.Mandant, fa);

                     return true;
                  }

               // PPS ProxyFertigungsbelege DTO aufbauen
               case UC.ProxyPpsProxyBelegTransformReservierung:
                  {
                     return GarritixProxyHandler.ContainerToFaBeleg(context);
                  }

               case UC.ProxyFaBelegTransformReservierung:
                  {
                     return GarritixProxyHandler.FaBelegToContainer(context);
                  }

               // PPS Belegproxy Service call
               case UC.FertigungsProxyBelegServiceCall:
                  {
                     GarritixProxyHandler.HandleFaBelegServiceCall(context);
                     return true;
                  }




               // Rückmeldung mit Bezug z.B. Kommi
               case UC.RuckmeldungBezug:
                  {
                     var ctx = (context as Rm.GarritixContextParameterBag) ?? throw new ArgumentException("ctx");

                     // If the bag carries no "Rueckmeldung" entry, the event is treated as handled
                     // and nothing is changed.
                     if (!ctx.Bag.ExistParameter("Rueckmeldung")) return true;
                     var rueckmeldung = ctx.Bag.ObjectValues["Rueckmeldung"] as Rm.Rueckmeldung;

                     // The reference is set on the feedback first, and only then does the batch
                     // takeover run on that same feedback object.
                     BasicFunctions.SetRueckmeldungBezug(ctx.Mandant, rueckmeldung);
                     // Chargenübernahme
                     ReservierungDataPpsRm.SetAutoChargen(ctx.Mandant, rueckmeldung);

                     return true;
                  }

               // Rückmeldung Löschen
               case UC.RuckmeldungLoeschen:
                  {
                     var ctx = (context as Rm.GarritixContextParameterBag) ?? throw new ArgumentException("ctx");

                     if (!ctx.Bag.ExistParameter("Rueckmeldung")) return true;
                     Rm.Rueckmeldung rueckmeldung = ctx.Bag.ObjectValues["Rueckmeldung"] as Rm.Rueckmeldung;

                     // A missing or wrongly typed feedback object is an error here, but feedback
                     // that already holds errors is skipped silently with true.
                     if (rueckmeldung == null) throw new ArgumentException("context");
                     if (rueckmeldung.Errors.NumberOfErrors != 0) return true;

                     // Delete, then Save, then the future-stock recalculation, so that the stock
                     // figures are computed only after the reservation changes for this feedback
                     // have been written.
                     ReservierungDataPpsRm.Delete(ctx.Mandant, rueckmeldung);

                     ReservierungDataPpsRm.Save(ctx.Mandant, rueckmeldung); //löschen

                     ZukunftigerLagerBestandData.UpdateReservierungenPps(ctx.Mandant, rueckmeldung);

                     return true;
                  }

               // Rückmeldung mit Bezug MA / BF löschen
               case UC.RuckmeldungLoeschenAus:
                  {
                     var ctx = (context as Rm.GarritixContextParameterBag) ?? throw new ArgumentException("ctx");

                     if (!ctx.Bag.ExistParameter("Rueckmeldung")) return true;
                     Rm.Rueckmeldung rueckmeldung = ctx.Bag.ObjectValues["Rueckmeldung"] as Rm.Rueckmeldung;

                     // Unlike the plain delete case, this path runs only the delete, with no null
                     // or error check, no save and no stock recalculation.
                     ReservierungDataPpsRm.Delete(ctx.Mandant, rueckmeldung);

                     return true;
                  }

               // Lagerbuchung
               case UC.LagerbuchungVor:
                  {
                     var ctx = (context as GarritixContextBeforeLagerbuchung) ?? throw new ArgumentException("ctx");
                     // While the flag holds -1, the reservation check is skipped and Cancel is
                     // left as the host set it. Example: an IU booking sets the flag to -1 below
                     // and is itself checked; any further before-booking event raised before the
                     // IU booking's after-event returns here early.
                     if(ctx.Mandant.ParameterBag.ExistParameter("abaLagerbewegungOhneReservierung"))
                     {
                        if (ctx.Mandant.ParameterBag.IntegerValues["abaLagerbewegungOhneReservierung"] == -1)
                        {
                           return true;
                        }
                     }
                     

                     // Only the movement types "IU" and "US" open this bypass window; every other
                     // type leaves the flag as it is.
                     if (ctx.LagerplatzBuchung.Bewegungsart == "IU" || ctx.LagerplatzBuchung.Bewegungsart == "US")
                     {
                        ctx.Mandant.ParameterBag.IntegerValues["abaLagerbewegungOhneReservierung"] = -1;
                     }

                     // The booking is cancelled exactly when AllowLagerbuchung returns false. If
                     // there is no origin storage place, null is passed as its handle.
                     ctx.Cancel = !ReservierungInfoDataLager.AllowLagerbuchung(ctx.Mandant, ctx.LagerplatzBuchung, ctx.Herkunftslagerplatz?.PlatzHandle);

                     return true;
                  }

               // Lagerbuchung
               case UC.LagerbuchungNach:
                  {
                     var ctx = (context as GarritixContextLagerbuchung) ?? throw new ArgumentException("ctx");
                     // Resetting to 0 closes the window that the matching before-event opened.
                     // Bookings of other types never touch the flag here.
                     if (ctx.LagerplatzBuchung.Bewegungsart == "IU" || ctx.LagerplatzBuchung.Bewegungsart == "US")
                     {
                        ctx.Mandant.ParameterBag.IntegerValues["abaLagerbewegungOhneReservierung"] = 0;
                     }

                     // die Info Belege werden hier nicht aktualisiert sondern erst im Liefer/VK Erfassung
                     //   z. B. kein Bestellbeleg in Info Tabelle

                     return true;
                  }

               default:
                  {
                     // Upper-casing both sides makes the match case-insensitive, so "aa" or "Aa"
                     // also return true. Any other unmatched id breaks out and ends in return
                     // false.
                     if (context.Listname.ToUpper().Equals("AA".ToUpper()))
                     {
                        return true;
                     }
                  }
                  break;
            }
         }
         catch (Exception ex)
         {
            // `throw;` rethrows with the original stack trace, so the host sees the same exception
            // after it has been logged.
            TraceLog.LogException(ex);
            throw;
         }

         // Reached only from the default branch when the list name is not "AA".
         return false;
      }

      #region "Listen"

      /// <summary>
      /// Numeric GarritixListId values for the customizing events handled in Entry; each number must
      /// match the event id the host raises, so changing one routes that event to the default
      /// branch.
      /// </summary>
      private static class UC
      {
         public const GarritixListId VkLagerbestandUpdate = (GarritixListId)16;
         public const GarritixListId VkBelegLoad = (GarritixListId)57;
         public const GarritixListId VkBelegSave = (GarritixListId)63;
         public const GarritixListId VkBelegAfterSave = (GarritixListId)64;
         public const GarritixListId VkBelegPositionDelete = (GarritixListId)83;
         public const GarritixListId AngebotObernehmen = (GarritixListId)105;
         public const GarritixListId VkBelegPositionAbfsDelete = (GarritixListId)90;
         public const GarritixListId ProxyVerkaufsBelegLoad = (GarritixListId)167;
         public const GarritixListId ProxyBelegServiceCall = (GarritixListId)187;
         public const GarritixListId ProxyVkBelegTransformReservierung = (GarritixListId)207;
         public const GarritixListId VkBelegProxyPositionCleanerReservierung = (GarritixListId)227;
         public const GarritixListId VkBelegProxyPositionCleanerReservierungPos = (GarritixListId)250;
         public const GarritixListId ProxyPpsBelegTransformReservierung = (GarritixListId)225;
         public const GarritixListId ProxyPpsBelegPositionTransformReservierung = (GarritixListId)248;
         public const GarritixListId FaBelegLoadWobeiOhne = (GarritixListId)142;
         public const GarritixListId FaBelegSave = (GarritixListId)111;
         public const GarritixListId FaBelegDelete = (GarritixListId)112;
         public const GarritixListId FaBelegUnDelete = (GarritixListId)144;
         public const GarritixListId FaZuMaterialeinlastungStart = (GarritixListId)116;
         public const GarritixListId ProxyPpsProxyBelegTransformReservierung = (GarritixListId)390;
         public const GarritixListId ProxyFaBelegTransformReservierung = (GarritixListId)388;
         public const GarritixListId FertigungsProxyBelegServiceCall = (GarritixListId)384;
         public const GarritixListId RuckmeldungBezug = (GarritixListId)146;
         public const GarritixListId RuckmeldungLoeschen = (GarritixListId)99;
         public const GarritixListId RuckmeldungLoeschenAus = (GarritixListId)101;
         public const GarritixListId LagerbuchungVor = (GarritixListId)367;
         public const GarritixListId LagerbuchungNach = (GarritixListId)109;
      }

      #endregion

      #region "Abwickler"

      /// <summary>
      /// Loads the document's reservations. Because both this catch and the one in Entry log and
      /// rethrow, a failure here is logged twice.
      /// </summary>
      private static bool HandleVkBelegLoad(GarritixContextBeleg ctx)
      {
         try
         {
            var mandant = ctx.Mandant;
            var beleg = ctx.Beleg;

            ReservierungDataAbf.Load(mandant, beleg);

            return true;
         }
         catch (Exception ex)
         {
            TraceLog.LogException(ex);
            throw;
         }
      }
      /// <summary>
      /// The path depends on the document's Wirkung. For None, the info data is filled from the
      /// document. For KommitWirkung, each position's commit reservations are rebuilt and written
      /// back. Validation then runs for every Wirkung.
      /// </summary>
      private static bool HandleBelegBeforeSave(GarritixContextBelegBeforeSave ctx)
      {
         var wirkung = ReservierungDataAbf.GetWirkung(ctx.Mandant, ctx.Beleg);
         if(wirkung == ReservierungWirkung.None)
            ReservierungInfoDataAbf.FillFromIsBeleg(ctx.Mandant, ctx.Beleg);

         if (wirkung == ReservierungWirkung.KommitWirkung)
         {
            foreach (var belPos in ctx.Beleg.Positionen)
            {
               // die Datenbankobjekte
               var resList = new ReservierungenList();
               // The query is made with the position's VorgangspositionsHandle, and only entries
               // whose Wirkung is KommitWirkung are kept. Reservations with any other Wirkung
               // therefore never reach UpdateKeys or SetAbf here.
               ReservierungData.GetList(ctx.Mandant, default(DispositionsTyp), 0, 0, 0, belPos.VorgangspositionsHandle)
                  .ForEach((r) =>
                  {

                     if (r.ReservierungWirkung == ReservierungWirkung.KommitWirkung)
                        resList.Add(r); // wenn eine Kommitreservierung auf dem Beleg gelöscht/neu oder anders lautet unten entfernen
                  });

               // Keys are updated before SetAbf, so the list written back to the position already
               // carries the position's current keys.
               ReservierungDataAbf.UpdateKeys(ctx.Mandant, belPos, resList);

               // Reservierung füllen und speichern
               ReservierungDataAbf.SetAbf(ctx.Mandant, belPos, resList);
            }
         }

         // Validation covers the whole document after any commit reservations have been rewritten
         // above.
         var isInvalid = !ReservierungValidator.ValidateReservierungen(ctx.Mandant, ctx.Beleg);

         if (isInvalid)
         {
            // Setting DoNotSave stops the save, but true is still returned, so a rejected save
            // cannot be told apart from an accepted one by the return value.
            ctx.DoNotSave  = true; 

            return true;
         }

         return true;
      }

      /// <summary>
      /// The steps run in a fixed order: make the position reservations permanent, save them,
      /// recalculate future stock, then delete temporary reservations by the document's capture
      /// key. The first step nulls ErfassungsKey on the kept reservations, so they no longer carry
      /// the key the final delete uses.
      /// </summary>
      private static bool HandleVkBelegSave(GarritixContextBeleg ctx)
      {
         try
         {
            var mandant = ctx.Mandant;
            var beleg   = ctx.Beleg;

            // Zielplatz als StdPlatz setzen
            VkBelegPositionSave(mandant, beleg);

            // VK Beleg Abfs speichern
            ReservierungDataAbf.Save(mandant, beleg);

            // Lagerbestand neu berechnen -> Ausgang und Reservierungsmenge
            ZukunftigerLagerBestandData.UpdateReservierungenAbf(mandant, beleg);

            // Temporaere ReservierungsObjekte löschen
            var erfassungsKey =
               ReservierungsFunctions.GetBelegErfassungsKey(beleg);

            ReservierungData.DeleteTemporaereReservierungen(mandant, erfassungsKey);

            return true;
         }
         catch (Exception ex)
         {
            TraceLog.LogException(ex);
            throw;
         }
      }

      /// <summary>
      /// Only standard, combination and lead positions are processed. A position without
      /// reservations skips the key update but is still descended into when its bill of materials
      /// is of type LosgroesseErfassen.
      /// </summary>
      private static void VkBelegPositionSave(Mandant man, Beleg beleg)
      {
         foreach (var belegPos in beleg.Positionen
            .Where(p => p.Positionstyp == Positionstyp.Standardposition
                || p.Positionstyp == Positionstyp.Kombinationsposition
                || p.Positionstyp == Positionstyp.Vorlauf)
            )
         {
            var lstAbfs = ReservierungDataAbf.GetAbf(man, belegPos);
            if (lstAbfs.Any())
            {
               ReservierungDataAbf.UpdateKeys(man, belegPos, lstAbfs);
               // Clearing IstTemporaer and ErfassungsKey turns capture-time reservations into
               // permanent ones before SetAbf writes them back onto the position.
               lstAbfs.ForEach(r =>
               {
                  r.IstTemporaer = false;
                  r.ErfassungsKey = null;
               });

               ReservierungDataAbf.SetAbf(man, belegPos, lstAbfs);
            }

            if (belegPos.Stuecklistentyp == Stuecklistentyp.LosgroesseErfassen)
            {
               foreach (var stueckli in belegPos.Stueckliste)
               {
                  VkBelegPositionStuecklisteSave(man, belegPos, stueckli);
               }
            }
         }
      }

      /// <summary>
      /// Recurses through nested bills of materials. Example: a position holds entry A of type
      /// LosgroesseErfassen, which holds B and C of other types. B's and C's reservations are made
      /// permanent, while A's own reservations are not read, because A only recurses.
      /// </summary>
      private static void VkBelegPositionStuecklisteSave(Mandant man,
         BelegPosition pos,
         BelegStueckliste stueck)
      {
         if (stueck.Stuecklistentyp == Stuecklistentyp.LosgroesseErfassen)
         {
            foreach (var stueckli in stueck.Stuecklisten)
            {
               VkBelegPositionStuecklisteSave(man, pos, stueckli);
            }
         }
         else
         {
            var lstAbfs = ReservierungDataAbf.GetAbf(man, stueck);
            // An entry without reservations returns at once, so UpdateKeys and SetAbf are never
            // called with an empty list.
            if (!lstAbfs.Any()) return;

            ReservierungDataAbf.UpdateKeys(man, stueck, lstAbfs);
            lstAbfs.ForEach(r =>
            {
               r.IstTemporaer = false;
               r.ErfassungsKey = null;
            });

            ReservierungDataAbf.SetAbf(man, stueck, lstAbfs);
         }
      }

      /// <summary>
      /// Resets run for both flag values, true and false, then for the info reservations. For
      /// positions of type LosgroesseErfassen the same resets are repeated on both the Stueckliste
      /// and the StuecklistenLoad collections. The method always returns true.
      /// </summary>
      private static bool HandleVkBelegPositionClear(GarritixContextBelegPosition ctx)
      {
         // Reservierungen müssen unbedingt immer gelöscht werden - Einfügung von Pos #8430
         ReservierungsFunctions.ResetReservierungenAbf(ctx.BelegPosition, true);
         ReservierungsFunctions.ResetReservierungenAbf(ctx.BelegPosition, false);
         // Info Reservierungen löschen
         ReservierungsFunctions.ResetReservierungenInfoAbf(ctx.BelegPosition);

         if (ctx.BelegPosition.Stuecklistentyp == Stuecklistentyp.LosgroesseErfassen)
         {
            // Stueckliste Abfs
            ReservierungsFunctions.ResetReservierungenAbf(ctx.BelegPosition.Stueckliste, true);
            ReservierungsFunctions.ResetReservierungenAbf(ctx.BelegPosition.Stueckliste, false);
            ReservierungsFunctions.ResetReservierungenAbf(ctx.BelegPosition.StuecklistenLoad, true);
            ReservierungsFunctions.ResetReservierungenAbf(ctx.BelegPosition.StuecklistenLoad, false);
            // Info Reservierungen löschen
            ReservierungsFunctions.ResetReservierungenInfoAbf(ctx.BelegPosition.Stueckliste);
            ReservierungsFunctions.ResetReservierungenInfoAbf(ctx.BelegPosition.StuecklistenLoad);
         }
         return true;
      }

      /// <summary>
      /// Only positions whose RessourceTyp is "MA" are visited. On each list that Get returns, the
      /// temporary flag and the capture key are cleared before Save runs for the whole document.
      /// </summary>
      private static bool HandlePpsBelegSave(Mandant mandant, Fa.Beleg beleg)
      {
         foreach (var faPos in beleg.Positionen.Where(p => p.RessourceTyp == "MA"))
         {
            var resListSource = ReservierungDataPpsFa.Get(mandant, faPos);

            // The Any check only guards ForEach; a position without reservations changes nothing.
            if (resListSource.Any())
            {
               resListSource.ForEach(r =>
               {
                  r.IstTemporaer = false;
                  r.ErfassungsKey = null;
               });
            }
         }


         // Save runs once for the whole production document, even when no "MA" position exists.
         ReservierungDataPpsFa.Save(mandant, beleg);

         return true;
      }
      #endregion
   }
}
