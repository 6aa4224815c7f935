/*
 * Turns a document line's demand into a purchase disposition batch ("Dispostapel") entry. It works
 * with three entities: a weekly batch keyed by week year and calendar week, a batch line carrying
 * article, supplier, price and quantity, and a causer record linking that batch line back to the
 * document line. Prepare loads what an earlier run left for a saved line, or builds new entities,
 * adjusts the batch line quantity by the net change and parks the three entities in the line's
 * GARRITIX properties. Execute must follow on the same BelegPosition; it takes the entities from
 * there and writes them. The reference item set on the line records this line's share and mode, so
 * a later Prepare can subtract that share again.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess;
using Renlarex.OfficeLine.Data.Entities;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.Basic;
using Renlarex.OfficeLine.Data;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Extensions;
using belnetor.Sage100.Integration.Feiertage.BusinessLogic;
using belnetor.Sage100.Integration.Telrirel.Dispostapel;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
using belnetor.Sage100.Integration.Telrirel;
using ArtikelMengenart = belnetor.Shared.FromSage.ArtikelMengenart;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic.BedarfsDecker
{
    /// <summary>
    /// Holds no instance state, so everything that passes from Prepare to Execute travels on the
    /// BelegPosition itself.
    /// </summary>
    public class BedarfsDeckerDispoStapel : IBedarfsDecker
    {
        /// <summary>
        /// Batch type used both when creating batches and when looking them up, so a batch is
        /// identified by its key together with this type and the client.
        /// </summary>
        public const short StapelTyp = 2;

        /// <summary>
        /// Prepare reuses earlier batch data only when the line's stored reference item carries
        /// this same mode.
        /// </summary>
        public Enums.BedarfsdeckerModus BedarfsdeckerModus
        {
            get { return Enums.BedarfsdeckerModus.DispoStapelEinkauf; }
        }

        /// <summary>
        /// Builds the batch key, so all lines whose document date falls in the same week share one
        /// batch.
        /// </summary>
        internal static string GetStappelKennung(DateTime belegdatum)
        {
            // The year is the week year, taken from the Thursday of the same week, so days around
            // New Year pair week 1 or 52/53 with the year that week belongs to.
            int week = Renlarex.Core.Tools.CalendarWeekDIN1355.FromDate(belegdatum).Week;
            // (DayOfWeek + 6) % 7 maps Monday to 0 and Sunday to 6, so adding 3 minus that lands
            // on Thursday: Monday adds 3 days, Sunday subtracts 3.
            int year = belegdatum.AddDays(3 - ((int)belegdatum.DayOfWeek + 6) % 7).Year;
            // The week is zero-padded to two digits, so week 7 of year Y gives "VFBY_07".
            return string.Format("VFB{0}_{1}", year, week.ToString("00"));
        }

        /// <summary>
        /// Must run before Execute for the same line. On failure the exception is logged and
        /// rethrown, and any properties already set on the line stay as they are.
        /// </summary>
        public void Prepare(Mandant man, BelegPosition belPos)
        {
            try
            {
                DispostapelItem dispostapelItem = null;
                DispostapelPositionenItem dispostapelPosItem = null;
                DispostapelPositionenVerursacherItem dispostapelVerursacher = null;
                BedarfsDeckerRefItem existingData = null;                

                // Only a line with a positive handle can have data from an earlier save; new lines
                // skip straight to creating entities.
                if (belPos.Handle > 0)
                {
                    // The reference item kept on the line under the true flag is preferred; the
                    // data layer is asked only when the line holds none.
                    existingData = belPos.GetBedarfsDeckerRefItem(true) ?? BedarfsDeckerRefData.GetBedarfsDeckerRefItem(man, belPos, true);
                    // If the earlier mode differs, all three entities stay null and new ones are
                    // built. The new batch line is in Added state, so nothing is subtracted
                    // further down.
                    if (existingData != null && existingData.Mode == Enums.BedarfsdeckerModus.DispoStapelEinkauf)
                    {
                        // Each of these lookups may return null on its own; any missing entity is
                        // then created below.
                        dispostapelItem = GetDispoStapelItem(man, existingData.DispoStapelkennung, BedarfsDeckerDispoStapel.StapelTyp);
                        dispostapelPosItem = GetDispoStapelPositionItem(man, existingData.DispoStapelPosId);
                        dispostapelVerursacher = GetDispostapelBedarfVerursacherItem(man, existingData.BelPosId);
                    }
                }

                // Loaded with the false flag. When none exists, a fresh item starts with zero
                // quantity and the line's UUID.
                BedarfsDeckerRefItem item = BedarfsDeckerRefData.GetBedarfsDeckerRefItem(man, belPos, false);
                if (item == null)
                {
                    item = new BedarfsDeckerRefItem();
                    item.MengeBasis = 0;
                    item.Uuid = belPos.BelPosUuid();
                }

                item.SetMode(man, Enums.BedarfsdeckerModus.Bestellung);

                // A new in-memory batch is built even if a batch with this week's key already
                // exists in the database. Execute checks the database before saving, so the batch
                // header is not written twice.
                if (dispostapelItem == null)
                    dispostapelItem = CreateDispoStapel(man, belPos);

             
                if (dispostapelPosItem == null)
                    dispostapelPosItem = CreateDispoStapelPosition(man, dispostapelItem.Stapelkennung, belPos, true);

                if (dispostapelVerursacher == null)
                    dispostapelVerursacher = CreateDispoStapelPositionVerursacher(man, dispostapelPosItem,belPos.HandleNew);

                

                // The three objects are parked in the line's GARRITIX properties so Execute can pick
                // them up later; Prepare must run before Execute.
                SetBelegPositionBedarfsdeckerDispoStapel(belPos, dispostapelItem);
                SetBelegPositionBedarfsdeckerDispoStapelPos(belPos, dispostapelPosItem);
                SetBelegPositionBedarfsdeckerDispoStapelPosVerursacher(belPos, dispostapelVerursacher);

                // Adds this line's share to what the batch line already holds. A newly created
                // batch line counts as 0, because null is treated as 0.
                dispostapelPosItem.MengeBasis = (dispostapelPosItem.MengeBasis ?? 0) + belPos.BedarfsdeckerMengeBasis();
                // On re-preparation of a saved line, the quantity recorded for it earlier is
                // subtracted from the loaded batch line, so it keeps the net change. Example: batch
                // holds 10, earlier share 4, new share 6 gives 10 + 6 - 4 = 12.
                if (existingData != null && dispostapelPosItem.State != EntityDataState.Added)
                    dispostapelPosItem.MengeBasis = (dispostapelPosItem.MengeBasis ?? 0) - existingData.MengeBasis;
                // The demand base quantity mirrors the net base quantity just computed.
                dispostapelPosItem.MengeBasisBedarf = (dispostapelPosItem.MengeBasis ?? 0);
                // Menge and MengeBedarf are converted from the net MengeBasis.
                dispostapelPosItem.Menge = belPos.GetMengenCalculator().GetMenge((dispostapelPosItem.MengeBasis ?? 0), ArtikelMengenart.BasisEinheit, false);
                dispostapelPosItem.MengeBedarf = belPos.GetMengenCalculator().GetMenge((dispostapelPosItem.MengeBasis ?? 0), ArtikelMengenart.BasisEinheit, false);

                // The causer record carries only this line's share, not the batch line total.
                dispostapelVerursacher.MengeBasis = belPos.BedarfsdeckerMengeBasis();              

                // Runs after the quantities are final, so the amount reflects the new net
                // quantity.
                dispostapelPosItem.CalculateBetrag(man);

                // The reference item stores only this document line's share.
                item.MengeBasis = belPos.BedarfsdeckerMengeBasis();
                // The line's expected date is the batch line's delivery date plus the grace days
                // looked up for the article.
                item.Liefertermin = dispostapelPosItem.LieferterminValue.AddKarenzDays(man, dispostapelPosItem.ArtikelnummerValue, false);
                item.SetMode(man, Enums.BedarfsdeckerModus.DispoStapelEinkauf);
                // The current item goes under the false flag and the earlier state under true.
                // existingData may be null and is stored as such; the next Prepare reads the true
                // slot first.
                belPos.SetBedarfsDeckerRefItem(item, false);
                belPos.SetBedarfsDeckerRefItem(existingData, true);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Saves the objects prepared by Prepare; the batch is written only if it is not yet in the
        /// database, the batch line and its causer link are inserted or updated.
        /// </summary>
        public void Execute(Mandant man, BelegPosition belPos)
        {
            try
            {
                // Each of these is null when Prepare has not run for this line, and the member
                // access below would then throw.
                DispostapelItem dispostapelItem = GetBelegPositionBedarfsdeckerDispoStapel(belPos);
                DispostapelPositionenItem dispostapelPosItem = GetBelegPositionBedarfsdeckerDispoStapelPos(belPos);
                DispostapelPositionenVerursacherItem dispostapelVerursacher = GetBelegPositionBedarfsdeckerDispoStapelPosVerursacher(belPos);

                // Only a batch about to be inserted takes its order date and week from the batch
                // line; an existing batch keeps its own values.
                if(dispostapelItem.State == EntityDataState.Added)
                {
                    dispostapelItem.Bestelltermin = dispostapelPosItem.BestellterminValue;
                    dispostapelItem.Bestellwoche = dispostapelPosItem.BestellwocheValue;
                }

                // Zero means not assigned. The line handle becomes the causer ID, and the process
                // position handle becomes the reference.
                if (dispostapelVerursacher.VerursacherID == 0)
                    dispostapelVerursacher.VerursacherID = belPos.Handle;

                if (dispostapelVerursacher.ReferenzID == 0)
                    dispostapelVerursacher.ReferenzID = belPos.VorgangspositionsHandle;

                // The database is searched by key and type, and an existing batch is not saved
                // again, so later lines joining that week's batch leave its header untouched.
                if (GetDispoStapelItem(man, dispostapelItem.Stapelkennung, dispostapelItem.Stapeltyp) == null)
                    dispostapelItem.Save(EntitySaveOptions.SaveAnyway);

                // Marking the state as Modified before saving turns the save into an update of the
                // existing row; otherwise the row is inserted.
                if (GetDispoStapelPositionItem(man, dispostapelPosItem.ID) == null)
                    dispostapelPosItem.Save(EntitySaveOptions.SaveAnyway);
                else
                {
                    dispostapelPosItem.State = EntityDataState.Modified;
                    dispostapelPosItem.Save(EntitySaveOptions.SaveAnyway);
                }

                // Existence is checked through the causer ID assigned above. An ID of 0 makes the
                // lookup return null, so such a record is inserted.
                if (GetDispostapelBedarfVerursacherItem(man, dispostapelVerursacher.VerursacherID) == null)
                    dispostapelVerursacher.Save(EntitySaveOptions.SaveAnyway);
                else
                {
                    dispostapelVerursacher.State = EntityDataState.Modified;
                    dispostapelVerursacher.Save(EntitySaveOptions.SaveAnyway);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Returns the batch line prepared for this document line, or null if Prepare has not
        /// stored one.
        /// </summary>
        public object GetBedarfsdeckerInstance(BelegPosition belPos)
        {
            return GetBelegPositionBedarfsdeckerDispoStapelPos(belPos);
        }

        /// <summary>
        /// Returns the stored batch, or null when the key is absent. A value of another type under
        /// the key makes the cast throw InvalidCastException.
        /// </summary>
        static DispostapelItem GetBelegPositionBedarfsdeckerDispoStapel(BelegPosition belPos)
        {
            DispostapelItem retval = null;

            if (belPos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitDeckerDispoStapel"))
                retval = (DispostapelItem)belPos.GARRITIXProperties.ObjectValues["abaVerfuegbarkeitDeckerDispoStapel"];

            if (retval != null)
                return retval;

            return null;
        }       

        /// <summary>
        /// Same lookup pattern as for the batch, applied to the batch line key.
        /// </summary>
        static DispostapelPositionenItem GetBelegPositionBedarfsdeckerDispoStapelPos(BelegPosition belPos)
        {
            DispostapelPositionenItem retval = null;

            if (belPos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitDeckerDispoStapelPos"))
                retval = (DispostapelPositionenItem)belPos.GARRITIXProperties.ObjectValues["abaVerfuegbarkeitDeckerDispoStapelPos"];

            if (retval != null)
                return retval;

            return null;
        }

        /// <summary>
        /// Same lookup pattern, applied to the causer key.
        /// </summary>
        static DispostapelPositionenVerursacherItem GetBelegPositionBedarfsdeckerDispoStapelPosVerursacher(BelegPosition belPos)
        {
            DispostapelPositionenVerursacherItem retval = null;

            if (belPos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitDeckerDispoStapelPosVerursacher"))
                retval = (DispostapelPositionenVerursacherItem)belPos.GARRITIXProperties.ObjectValues["abaVerfuegbarkeitDeckerDispoStapelPosVerursacher"];

            if (retval != null)
                return retval;

            return null;
        }
       

        /// <summary>
        /// Overwrites any earlier value under the key. The three keys used by the setters must
        /// match the ones read by the getters.
        /// </summary>
        static void SetBelegPositionBedarfsdeckerDispoStapel(BelegPosition belPos, DispostapelItem item)
        {
            belPos.GARRITIXProperties.ObjectValues["abaVerfuegbarkeitDeckerDispoStapel"] = item;
        }

        static void SetBelegPositionBedarfsdeckerDispoStapelPos(BelegPosition belPos, DispostapelPositionenItem item)
        {
            belPos.GARRITIXProperties.ObjectValues["abaVerfuegbarkeitDeckerDispoStapelPos"] = item;
        }

        static void SetBelegPositionBedarfsdeckerDispoStapelPosVerursacher(BelegPosition belPos, DispostapelPositionenVerursacherItem item)
        {
            belPos.GARRITIXProperties.ObjectValues["abaVerfuegbarkeitDeckerDispoStapelPosVerursacher"] = item;
        }

        /// <summary>
        /// Builds the batch in memory only; nothing is saved until Execute. The key comes from the
        /// document date but the order date is today, so the two can fall in different weeks.
        /// </summary>
        static DispostapelItem CreateDispoStapel(Mandant man, BelegPosition belPos)
        {
            string kennung = GetStappelKennung(belPos.Parent.Belegdatum);

            DispostapelItem item = man.MainDevice.Entities.Dispostapel.Create(kennung, BedarfsDeckerDispoStapel.StapelTyp, man.Id);
            item.State = EntityDataState.Added;
            item.Mandant = man.Id;
            item.Stapelkennung = kennung;
            item.Stapeltyp = BedarfsDeckerDispoStapel.StapelTyp;
            item.Bestelltermin = DateTime.Now.Date;      
            item.Bestellwoche = item.BestellterminValue.Kalenderwoche();
            // The disposition date and week are copied from the document line's delivery date and
            // week.
            item.Dispotermin = belPos.Liefertermin;
            item.Dispowoche = belPos.Lieferwoche;
            item.Verursacher = true;           
            return item;
        }

        /// <summary>
        /// Builds an unsaved batch line for the document line's article and variant. The purchase
        /// unit is the base unit with conversion factor 1, and the price unit is 1.
        /// </summary>
        static DispostapelPositionenItem CreateDispoStapelPosition(Mandant man, string stapelkennung, BelegPosition belPos, bool setTan)
        {
            int om = 1;

            int tan = 0;
            // Without setTan the batch line ID stays 0.
            if(setTan)
            tan = man.MainDevice.GetTan("ELBELORDispostapelPositionen", man.Id);
            DispostapelPositionenItem pos = man.MainDevice.Entities.DispostapelPositionen.Create(tan, man.Id);
            pos.State = EntityDataState.Added;
            pos.Mandant = man.Id;
            pos.Stapelkennung = stapelkennung;
            // Batch lines created here get origin kind 2.
            pos.Ursprungsart = 2;
            // EUR and its decimal places are only defaults; they are replaced below when an
            // account is found for the supplier.
            pos.WKz = man.WaehrungsManager.WaehrungEUR.Wkz;
            pos.EinzelpreisNks = man.WaehrungsManager.WaehrungEUR.Nachkommastellen;
            ArtikelLieferantItem artLieferant = EntityData.GetArtikelLieferantItem(man, belPos);
            if (artLieferant != null && !string.IsNullOrEmpty(artLieferant.Lieferant))
                pos.Lieferant = artLieferant.Lieferant;
            // The replenishment time is fetched before the dates because the delivery date is
            // derived from it.
            pos.Wiederbeschaffungszeit = EntityData.GetArtkelWiederbeschaffungszeit(man, belPos, artLieferant);
            pos.Bestelltermin = DateTime.Now.Date;            
            pos.Bestellwoche = pos.BestellterminValue.Kalenderwoche();
            // The delivery date is today plus the replenishment time in working days. It is then
            // passed to the holiday manager with the document's A1 address number, which returns a
            // valid date. The delivery week follows from that result.
            pos.Liefertermin = new FeiertagManager(man).GetValidDatum(pos.BestellterminValue.AddWorkingDays(man, pos.WiederbeschaffungszeitValue), pos.WiederbeschaffungszeitValue, 1, true, belPos.Parent.A1AdressNummer);
            pos.Lieferwoche = pos.LieferterminValue.Kalenderwoche();
            pos.Artikelnummer = belPos.Artikelnummer;
            pos.AuspraegungID = belPos.AuspraegungsHandle;
            pos.MengeBasisEinheit = belPos.BasisMengeneinheit;
            pos.MengeBasisNKS = belPos.MengeBasisNks;
            pos.MengeEKUmrechnung = om;
            pos.MengeEKEinheit = belPos.BasisMengeneinheit;
            pos.Dimensionstext = belPos.Dimensionstext;
            pos.Steuerklasse = belPos.Steuerklasse;
            pos.Steuercode = belPos.Steuercode;
            pos.Preiseinheit = 1;
            pos.Bezeichnung1 = belPos.Bezeichnung1;
            pos.Bezeichnung2 = belPos.Bezeichnung2;
            pos.Kostenstelle = belPos.Kostenstelle;
            pos.Kostentraeger = belPos.Kostentraeger;
            pos.Langtext = belPos.Langtext;
            // Supplier article data wins when present, and inside this block the supplier is
            // assigned again without the empty check. Without that data, the variant's main
            // supplier is used.
            if (artLieferant != null)
            {
                pos.Lieferant = artLieferant.Lieferant;
                pos.Bestellnummer = artLieferant.Bestellnummer;
                pos.Referenzbezeichnung1 = artLieferant.Bezeichnung1;
                pos.Referenzbezeichnung2 = artLieferant.Bezeichnung2;
                pos.MengeEKBerechnung = artLieferant.MengenberechnungEK;
                pos.MengeEKDimensionen = null;
            }
            else
            {
                pos.Lieferant = belPos.ArtikelVariant(man).Hauptlieferant;
            }

            // The chosen supplier's account supplies taxation, revenue code, currency and, through
            // its address, language. Price decimals are looked up in the currency list only when
            // the currency is not EUR.
            KontokorrentItem k = man.MainDevice.Entities.Kontokorrent.GetItem(pos.Lieferant, man.Id);
            if (k != null)
            {
                pos.Besteuerung = k.Besteuerung;
                pos.Erloescode = k.Erloescode;
                pos.WKz = k.WKz;
                if (pos.WKz != man.WaehrungsManager.WaehrungEUR.Wkz)
                    pos.EinzelpreisNks = man.WaehrungsManager.Waehrungen.FirstOrDefault(p => p.Wkz == pos.WKzValue).Nachkommastellen;
                AdressenItem a = man.MainDevice.Entities.Adressen.GetItem(k.AdresseValue, man.Id);
                if (a != null)
                    pos.Sprache = a.Sprache;
            }

            decimal einzelpreis = 0, rabatt = 0;
            int preisart = 0;


            // The price lookup uses the document line's base quantity.
            Preise.GetEKEinzelpreis(man, pos.Artikelnummer, pos.AuspraegungIDValue, pos.LieferantValue, belPos.BedarfsdeckerMengeBasis(), ref einzelpreis, ref rabatt, ref preisart);

            // Only price and discount are taken from the lookup; the returned price kind is not
            // stored.
            pos.Einzelpreis = einzelpreis;
            pos.Rabatt = rabatt;

            // Framework agreement references are set only for positive handles; otherwise they are
            // left as created.
            if (belPos.RahmenvertragsHandle > 0)
                pos.RahmenvertragsID = belPos.RahmenvertragsHandle;

            if (belPos.RahmenvertragPositionsHandle > 0)
                pos.RavPosId = belPos.RahmenvertragPositionsHandle;
            
            return pos;
        }

        /// <summary>
        /// Creates an unsaved causer of kind Beleg, passing the kind twice along with the batch
        /// line ID, the given document line ID and 0.
        /// </summary>
        static DispostapelPositionenVerursacherItem CreateDispoStapelPositionVerursacher(Mandant man, DispostapelPositionenItem dispostapelPos, int belPosId)
        {
            DispostapelPositionenVerursacherItem item = man.MainDevice.Entities.DispostapelPositionenVerursacher.Create(
                (short)DispositionBedarfsverursacher.Beleg,
                dispostapelPos.ID,
                (short)DispositionBedarfsverursacher.Beleg,
                belPosId,
                0,
                man.Id);

            return item;
        }

        /// <summary>
        /// Looks up a batch by key, type and client and returns null when none exists. Both Prepare
        /// and Execute use it.
        /// </summary>
        public static DispostapelItem GetDispoStapelItem(Mandant man, string stapelkennung, short stapeltyp)
        {
            DispostapelItem item = man.MainDevice.Entities.Dispostapel.GetItem(stapelkennung, stapeltyp, man.Id);
            
            if (item == null)
                return null;

            return item;
           
        }      

        /// <summary>
        /// Looks up a batch line by its ID within the client, returning null when not found.
        /// </summary>
        static DispostapelPositionenItem GetDispoStapelPositionItem(Mandant man, int posId)
        {
            DispostapelPositionenItem item = man.MainDevice.Entities.DispostapelPositionen.GetItem(posId, man.Id);
            
            if (item == null)
                return null;

            return item;
        }

        /// <summary>
        /// Searches for a batch line that matches the document line's article and variant, today's
        /// order date and week, the supplier if known, the replenishment time and the framework
        /// agreement, with no project. A match is marked Modified, so a later save updates it.
        /// </summary>
        static DispostapelPositionenItem GetDispoStapelPositionItem(Mandant man, string stapelkennung, BelegPosition belPos)
        {
            QueryParameterList filter = new QueryParameterList();
            filter.AddClauseParameter("Mandant", man.Id);
            filter.AddClauseParameter("Stapelkennung", stapelkennung);
            filter.AddClauseParameter("Artikelnummer", belPos.Artikelnummer);
            filter.AddClauseParameter("AuspraegungID", belPos.AuspraegungsHandle);
            // Filters on origin kind 0, whereas CreateDispoStapelPosition assigns 2.
            filter.AddClauseParameter("Ursprungsart", 0);
            DateTime date = DateTime.Now.Date;
            // Today's date and its week are part of the filter, so batch lines ordered on other
            // days do not match.
            filter.AddClauseParameter("Bestelltermin", date);
            filter.AddClauseParameter("Bestellwoche", date.Kalenderwoche());
            ArtikelLieferantItem artLieferant = EntityData.GetArtikelLieferantItem(man, belPos);
            if (artLieferant != null)
            {
                if (!string.IsNullOrEmpty(artLieferant.Lieferant))
                    filter.AddClauseParameter("Lieferant", artLieferant.Lieferant);
            }

            // Uses the supplier's replenishment time when it is positive, otherwise the variant's,
            // with null becoming 0. Both branches assign a value, so this clause is always added
            // to the filter.
            short? wiederbeschaffungszeit = null;
            if (artLieferant != null && artLieferant.WiederbeschaffungszeitValue > 0)
                wiederbeschaffungszeit = artLieferant.WiederbeschaffungszeitValue;
            else
                wiederbeschaffungszeit = belPos.ArtikelVariant(man).Wiederbeschaffungszeit .GetValueOrDefault ();

            if (wiederbeschaffungszeit.HasValue)
            filter.AddClauseParameter("Wiederbeschaffungszeit", wiederbeschaffungszeit.Value);
            // A handle of 0 is matched against a database null rather than against 0.
            if (belPos.RahmenvertragsHandle == 0)
                filter.AddClauseParameter("RahmenvertragsID", DBNull.Value);
            else
                filter.AddClauseParameter("RahmenvertragsID", belPos.RahmenvertragsHandle);
            if (belPos.RahmenvertragPositionsHandle == 0)
                filter.AddClauseParameter("RavPosId", DBNull.Value);
            else
                filter.AddClauseParameter("RavPosId", belPos.RahmenvertragPositionsHandle);
            filter.AddClauseParameter("Projektnummer", DBNull.Value);           

            DispostapelPositionenItem item = man.MainDevice.Entities.DispostapelPositionen.GetItem(filter);

            if (item == null)
                return null;

            item.State = EntityDataState.Modified;
            
            return item;
        }

        /// <summary>
        /// An ID of 0 returns null without a query. Otherwise the first causer of kind Beleg for
        /// that ID is returned, or null if there is none.
        /// </summary>
        static DispostapelPositionenVerursacherItem GetDispostapelBedarfVerursacherItem(Mandant man, int vkBelPosId)
        {
            if (vkBelPosId == 0)
                return null;

            return EntityData.GetDispostapelBedarfVerursacher(man, vkBelPosId, DispositionBedarfsverursacher.Beleg).FirstOrDefault();
        }
    }
}
