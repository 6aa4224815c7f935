/*
 * Decides how DispositionsTyp.Abfall reservations behave for a Beleg and keeps them attached to
 * its positions and variable BOM parts (BelegStueckliste). Wirkung and Erfassung modus are looked
 * up in the Belegarten tables by the document Kennzeichen. If the referenced document already
 * holds Abfall reservations with the same Wirkung, the result becomes Keine. Each position and
 * part carries two lists through ReservierungsFunctions: a working list (flag false) and a clone
 * snapshot (flag true). GetAbf loads a list from ReservierungData when the working list is empty,
 * and SetAbf stamps keys through UpdateKeys before storing it. Save, Delete and Transform collect
 * these lists and write them to the database; Transform can also copy reservations from a
 * referenced position and fill Lagerplatz allocations from stock.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Lager;
using static belnetor.Sage100.Integration.Reservierung.Const.Enums;
using belnetor.Sage100.Integration.Reservierung.Helper;
using belnetor.Sage100.Integration.Reservierung.Items;
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Security.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Integration.Reservierung.Data
{
    /// <summary>
    /// Holds no fields; all state lives on the Beleg, position and part objects (through
    /// ReservierungsFunctions) and in the database.
    /// </summary>
    public static class ReservierungDataAbf
    {
        /// <summary>
        /// Gets the wirkung.
        /// </summary>
        /// <param name="man">The man.</param>
        /// <param name="erfassungsArt">The erfassungs art.</param>
        /// <param name="belegKennzeichen">The beleg kennzeichen.</param>
        /// <returns></returns>
        public static ReservierungWirkung GetWirkung(Mandant man, Erfassungsart erfassungsArt, string belegKennzeichen)
        {
            // Einkauf reads the EK Belegarten table; every other Erfassungsart, Verkauf included,
            // reads the VK table.
            var sql = erfassungsArt == Erfassungsart.Einkauf ? "KHKEKBelegarten" : "KHKVKBelegarten";
            // The Int16 column value is cast to the enum without a range check, so any stored
            // number passes through unchanged. The Kennzeichen is passed through
            // SqlStrings.ToSqlString before it is placed in the filter.
            return (ReservierungWirkung)man.MainDevice.Lookup.GetInt16("USER_ReservierungWirkung", sql, $"Kennzeichen = {SqlStrings.ToSqlString(belegKennzeichen)}");
        }
        /// <summary>
        /// Gets the wirkung.
        /// </summary>
        /// <param name="man">The man.</param>
        /// <param name="erfassungsArt">The erfassungs art.</param>
        /// <param name="belId">The bel id.</param>
        /// <returns></returns>
        public static ReservierungWirkung GetWirkung(Mandant man, Erfassungsart erfassungsArt, int belId)
        {
            var sql = erfassungsArt == Erfassungsart.Einkauf ? "KHKEKBelege" : "KHKVKBelege";
            // Resolves the document's Belegkennzeichen by Mandant and BelId from the Belege table,
            // then reuses the Kennzeichen overload. This lookup goes through
            // GenericConnection.Lookup, while the Kennzeichen overload uses MainDevice.Lookup.
            var belKennzeichen = man.MainDevice.GenericConnection.Lookup.GetString("Belegkennzeichen", sql, $"Mandant = {man.Id} AND BelId = {belId}");
            return GetWirkung(man, erfassungsArt, belKennzeichen);
        }

        /// <summary>
        /// Gets the wirkung.
        /// </summary>
        /// <param name="man">The man.</param>
        /// <param name="erfassungsArt">The erfassungs art.</param>
        /// <param name="belegKennzeichen">The beleg kennzeichen.</param>
        /// <param name="handleReferenzbeleg">The handle referenzbeleg.</param>
        /// <returns></returns>
        public static ReservierungWirkung GetWirkung(Mandant man, Erfassungsart erfassungsArt, string belegKennzeichen, int handleReferenzbeleg)
        {
            var wirkung = GetWirkung(man, erfassungsArt, belegKennzeichen);
            // A handle of 0 or below means there is no referenced document, so the Belegart's own
            // Wirkung is returned unchanged.
            if (handleReferenzbeleg > 0)
            {
                var wirkungRefBeleg = GetWirkung(man, erfassungsArt, handleReferenzbeleg);
                // Loads the Abfall reservations of the referenced document, passing its handle in
                // the same argument slot where Load passes beleg.Handle; all other filter
                // arguments are 0.
                var reservierungenRef = ReservierungData.GetList(man, DispositionsTyp.Abfall, handleReferenzbeleg, 0, 0, 0);
                // Example: both documents have the same Wirkung and the referenced one has two
                // reservations, so Keine is returned. If the Wirkungen differ, or the referenced
                // document has no reservations, this document's own Wirkung stands.
                if (wirkung == wirkungRefBeleg && reservierungenRef.Count > 0)
                    return ReservierungWirkung.Keine;
            }
            return wirkung;
        }

        /// <summary>
        /// Gets the wirkung.
        /// </summary>
        /// <param name="man">The man.</param>
        /// <param name="beleg">The beleg.</param>
        /// <returns></returns>
        public static ReservierungWirkung GetWirkung(Mandant man, Beleg beleg)
        {
            // Delegates with the document's Erfassungsart, Kennzeichen and HandleReferenzbeleg, so
            // the reference rule works at document level.
            return GetWirkung(man, beleg.Erfassungsart, beleg.Kennzeichen, beleg.HandleReferenzbeleg);
        }
        /// <summary>
        /// Gets the wirkung.
        /// </summary>
        /// <param name="man">The man.</param>
        /// <param name="belPos">The bel position.</param>
        /// <returns></returns>
        public static ReservierungWirkung GetWirkung(Mandant man, BelegPosition belPos)
        {
            var wirkung = GetWirkung(man, belPos.Erfassungsart, belPos.Parent.Kennzeichen);
            // The reference check is gated on the position's own HandleReferenz. The compared
            // Wirkung, however, comes from the parent document's HandleReferenzbeleg.
            if (belPos.HandleReferenz > 0)
            {
                var wirkungRefBeleg = GetWirkung(man, belPos.Erfassungsart, belPos.Parent.HandleReferenzbeleg);
                // Looks up reservations by the referenced position handle and this position's
                // VorgangspositionsHandle, not by document.
                var reservierungenRef = ReservierungData.GetList(man, DispositionsTyp.Abfall, 0, belPos.HandleReferenz, 0, belPos.VorgangspositionsHandle);
                if (wirkung == wirkungRefBeleg && reservierungenRef.Count > 0)
                    return ReservierungWirkung.Keine;
            }
            return wirkung;
        }
        /// <summary>
        /// Gets the erfassung modus.
        /// </summary>
        /// <param name="man">The man.</param>
        /// <param name="erfassungsArt">The erfassungs art.</param>
        /// <param name="belegKennzeichen">The beleg kennzeichen.</param>
        /// <returns></returns>
        public static ReservierungErfassungModus GetErfassungModus(Mandant man, Erfassungsart erfassungsArt, string belegKennzeichen)
        {
            // Uses the same table choice as GetWirkung: Einkauf reads EK, everything else reads
            // VK.
            var sql = erfassungsArt == Erfassungsart.Einkauf ? "KHKEKBelegarten" : "KHKVKBelegarten";
            // Reads USER_ReservierungModusErfassung for the Kennzeichen and casts it to the enum
            // without a range check.
            return (ReservierungErfassungModus)man.MainDevice.Lookup.GetInt16("USER_ReservierungModusErfassung", sql, $"Kennzeichen = {SqlStrings.ToSqlString(belegKennzeichen)}");
        }
        /// <summary>
        /// Gets the erfassung modus.
        /// </summary>
        /// <param name="man">The man.</param>
        /// <param name="erfassungsArt">The erfassungs art.</param>
        /// <param name="belId">The bel id.</param>
        /// <returns></returns>
        public static ReservierungErfassungModus GetErfassungModus(Mandant man, Erfassungsart erfassungsArt, int belId)
        {
            var sql = erfassungsArt == Erfassungsart.Einkauf ? "KHKEKBelege" : "KHKVKBelege";
            // Resolves the Kennzeichen from the document row, then delegates to the Kennzeichen
            // overload.
            var belKennzeichen = man.MainDevice.GenericConnection.Lookup.GetString("Belegkennzeichen", sql, $"Mandant = {man.Id} AND BelId = {belId}");
            return GetErfassungModus(man, erfassungsArt, belKennzeichen);
        }

        /// <summary>
        /// Belegarts the mit reservierung.
        /// </summary>
        /// <param name="man">The man.</param>
        /// <param name="kennzeichen">The kennzeichen.</param>
        /// <param name="kto">To.</param>
        /// <param name="artikelnummer">The artikelnummer.</param>
        /// <param name="erfassungsart">The erfassungsart.</param>
        /// <returns></returns>
        public static bool BelegartMitReservierung(Mandant man, string kennzeichen, string kto, string artikelnummer,
            Erfassungsart erfassungsart)
        {
            if (erfassungsart != Erfassungsart.Verkauf) //Nur bei VK-Anfrage, AB, LS, RE
                return false;

            // A null or empty Kennzeichen returns false before any database lookup is made.
            if (string.IsNullOrEmpty(kennzeichen))
                return false;

            // The non-short-circuit & makes both lookups always run. False is returned only when
            // the article is neither Lagerfuehrung nor a variable BOM. Example: Lagerfuehrung
            // false and Stuecklistentyp VariableStueckliste fails the second operand, so the
            // method continues.
            if (!man.MainDevice.GenericConnection.Lookup.GetBoolean("Lagerfuehrung", "ELBELORArtikel", $"Mandant = {man.Id} AND Artikelnummer = {SqlStrings.ToSqlString(artikelnummer)}") &
                man.MainDevice.GenericConnection.Lookup.GetInt16("Stuecklistentyp", "ELBELORArtikel", $"Mandant = {man.Id} AND Artikelnummer = {SqlStrings.ToSqlString(artikelnummer)}") != (int) Stuecklistentyp.VariableStueckliste)
                return false; //Nur Lagergeführte und variable Stücklisten

            // Only the VK Belegarten table is read here, because earlier checks let only Verkauf
            // through.
            var belegMitReservierung = (ReservierungModus)man.MainDevice.GenericConnection.Lookup.GetInt16("USER_ReservierungModus", "KHKVKBelegarten", "Kennzeichen = " + SqlStrings.ToSqlString(kennzeichen));
            switch (belegMitReservierung)
            {
                case ReservierungModus.Keine:
                    //Belegart ohne Reservierung
                    return false;
                case ReservierungModus.Immer:
                    //Belegart mit Reservierung
                    return true;
                // The result depends on the customer account (Kto) flag USER_MitReservierung in
                // the Kontokorrent table.
                case ReservierungModus.Kundenbezogen:
                    //Reservierung je nach Kunde?
                    return man.MainDevice.GenericConnection.Lookup.GetBoolean("USER_MitReservierung", "ELBELORKontokorrent", $"Mandant = {man.Id} AND Kto = {SqlStrings.ToSqlString(kto)}");
                case ReservierungModus.Artikelbezogen:
                    //Reservierung je nach Artikel?
                    return man.MainDevice.GenericConnection.Lookup.GetBoolean("USER_MitReservierungVK", "ELBELORArtikel", $"Mandant = {man.Id} AND Artikelnummer = {SqlStrings.ToSqlString(artikelnummer)}");
                // Both the article flag and the customer flag must be true. Because &&
                // short-circuits, the customer lookup is skipped when the article flag is false.
                case ReservierungModus.ArtikelKundenbezogen:
                    //Reservierung je nach Artikel UND Kunde?
                    return man.MainDevice.GenericConnection.Lookup.GetBoolean("USER_MitReservierungVK", "ELBELORArtikel", $"Mandant = {man.Id} AND Artikelnummer = {SqlStrings.ToSqlString(artikelnummer)}") &&
                           man.MainDevice.GenericConnection.Lookup.GetBoolean("USER_MitReservierung", "ELBELORKontokorrent", $"Mandant = {man.Id} AND Kto = {SqlStrings.ToSqlString(kto)}");
            }
            // Reached for any stored mode value outside the five handled cases.
            return false;
        }

        /// <summary>
        /// Loads the specified man.
        /// </summary>
        /// <param name="man">The man.</param>
        /// <param name="beleg">The beleg.</param>
        /// <returns></returns>
        public static ReservierungenList Load(Mandant man, Beleg beleg)
        {
            var reservierungen = new ReservierungenList();
            // Loads every Abfall reservation of the document in one query by beleg.Handle, then
            // distributes them by BelPosId to the positions below.
            reservierungen = ReservierungData.GetList(man, DispositionsTyp.Abfall, beleg.Handle, 0, 0, 0);
            //Loop through Positionen
            foreach (var pos in beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Lieferartikel || p.Positionstyp == Positionstyp.Frei || p.Positionstyp == Positionstyp.Ressource))
            {
                // Only Lieferartikel, Frei and Ressource positions receive lists, and each of them
                // gets one even if it is empty. The snapshot slot receives resList.Clone() instead
                // of the same instance as the working slot.
                var resList = new ReservierungenList();
                foreach (var res in reservierungen)
                    if (res.BelPosId != null && res.BelPosId == pos.Handle)
                        resList.Add(res);
                //Setze BelPosReservierungen auf Beleg-Position
                ReservierungsFunctions.SetReservierungenAbf(pos, resList, false);
                //Setze BelPosReservierungenClone auf Beleg-Position
                ReservierungsFunctions.SetReservierungenAbf(pos, resList.Clone(), true);
            }
            // Returns the whole document's list, including reservations whose BelPosId is null or
            // matches no filtered position.
            return reservierungen;
        }

        /// <summary>
        /// Gets the abf.
        /// </summary>
        /// <param name="man">The man.</param>
        /// <param name="belPos">The bel position.</param>
        /// <returns></returns>
        public static ReservierungenList GetAbf(Mandant man, BelegPosition belPos)
        {
            // Returns the working list from the position when it exists and has entries. A null or
            // empty list triggers a reload from the database, so positions without reservations
            // query again on every call.
            var resList = ReservierungsFunctions.GetReservierungenAbf(belPos, false);
            if (resList != null && resList.Any())
                return resList;

            resList = new ReservierungenList();
            // A position with Handle 0 has no stored rows, so it gets an empty list without any
            // query.
            if (belPos.Handle > 0)
                resList = ReservierungData.GetList(man, DispositionsTyp.Abfall, 0, belPos.Handle, 0, 0);
            // With a base quantity of 0, each reservation's MengeBasis and MengeLager are set to 0
            // in memory; stored rows change only when they are saved.
            if (belPos.MengeBasis == 0)
                resList.ForEach(r => { r.MengeBasis = 0; r.MengeLager = 0; });
            
            // SetAbf stamps the keys and stores the list as the working list. The next line then
            // overwrites the snapshot with a clone, so every reload also resets the snapshot.
            SetAbf(man, belPos, resList);
            ReservierungsFunctions.SetReservierungenAbf(belPos, resList.Clone(), true);

            return resList;
        }
        /// <summary>
        /// Gets the abf.
        /// </summary>
        /// <param name="man">The man.</param>
        /// <param name="stck">The stck.</param>
        /// <returns></returns>
        public static ReservierungenList GetAbf(Mandant man, BelegStueckliste stck)
        {
            // Uses the same cache rule as the position overload: only a non-empty working list is
            // returned directly.
            var resList = ReservierungsFunctions.GetReservierungenAbf(stck, false);
            if (resList != null && resList.Any())
                return resList;
            // An unsaved part has Handle 0, so HandleNew is used. Example: Handle 0 and HandleNew
            // 17 select reservations with BelPosStId 17.
            var stckHandle = stck.Handle > 0 ? stck.Handle : stck.HandleNew;
            resList = new ReservierungenList();
            // The part's reservations are filtered out of the parent position's list. This can
            // trigger GetAbf on the parent, which loads all of the position's rows.
            resList.AddRange(GetAbf(man, stck.Parent).Where(r => r.BelPosStId != null && r.BelPosStId == stckHandle));
            if (stck.MengeBasis == 0)
                resList.ForEach(r => { r.MengeBasis = 0; r.MengeLager = 0; });
            // SetAbf keys the list to the parent position and sets BelPosStId to this part's
            // handle before storing it.
            SetAbf(man, stck, resList);
            ReservierungsFunctions.SetReservierungenAbf(stck, resList.Clone(), true);
            return resList;
        }

        /// <summary>
        /// Gets the abf loaded.
        /// </summary>
        /// <param name="man">The man.</param>
        /// <param name="belPos">The bel position.</param>
        /// <returns></returns>
        internal static ReservierungenList GetAbfLoaded(Mandant man, BelegPosition belPos)
        {
            // Returns the snapshot slot. When it is null, GetAbf already writes a clone there, and
            // the SetReservierungenAbf call then replaces it with another clone of the same list.
            var resList = ReservierungsFunctions.GetReservierungenAbf(belPos, true);
            if (resList == null)
                ReservierungsFunctions.SetReservierungenAbf(belPos, GetAbf(man, belPos).Clone(), true);
            return ReservierungsFunctions.GetReservierungenAbf(belPos, true);
        }
        /// <summary>
        /// Gets the abf loaded.
        /// </summary>
        /// <param name="man">The man.</param>
        /// <param name="stck">The stck.</param>
        /// <returns></returns>
        internal static ReservierungenList GetAbfLoaded(Mandant man, BelegStueckliste stck)
        {
            // Relies on GetAbf(stck) to write the snapshot slot as a side effect, then returns
            // that slot.
            var resList = ReservierungsFunctions.GetReservierungenAbf(stck, true);
            if (resList == null)
                GetAbf(man, stck);
            return ReservierungsFunctions.GetReservierungenAbf(stck, true);
        }

        /// <summary>
        /// Sets the abf.
        /// </summary>
        /// <param name="man">The man.</param>
        /// <param name="belPos">The bel position.</param>
        /// <param name="reservierungen">The reservierungen.</param>
        public static void SetAbf(Mandant man, BelegPosition belPos, ReservierungenList reservierungen)
        {
            // Null is treated as an empty list, so the working slot never holds null after this
            // call.
            if (reservierungen == null)
                reservierungen = new ReservierungenList();
            // Keys are stamped before storing, so the working list always carries the current
            // document, position and process ids.
            UpdateKeys(man, belPos, reservierungen);
            ReservierungsFunctions.SetReservierungenAbf(belPos, reservierungen, false);

            // The snapshot is created empty only when it is missing; an existing snapshot, which
            // GetAbfLoaded returns, is kept.
            var resList = ReservierungsFunctions.GetReservierungenAbf(belPos, true);
            if (resList == null)
                ReservierungsFunctions.SetReservierungenAbf(belPos, new ReservierungenList(), true);
        }
        /// <summary>
        /// Sets the abf.
        /// </summary>
        /// <param name="man">The man.</param>
        /// <param name="stck">The stck.</param>
        /// <param name="reservierungen">The reservierungen.</param>
        public static void SetAbf(Mandant man, BelegStueckliste stck, ReservierungenList reservierungen)
        {
            if (reservierungen == null)
                reservierungen = new ReservierungenList();
            // Stamps the parent position's ids and this part's BelPosStId; nested variable parts
            // are keyed from their own lists.
            UpdateKeys(man, stck, reservierungen);
            ReservierungsFunctions.SetReservierungenAbf(stck, reservierungen, false);

            var resList = ReservierungsFunctions.GetReservierungenAbf(stck, true);
            if (resList == null)
                ReservierungsFunctions.SetReservierungenAbf(stck, new ReservierungenList(), true);
        }

        /// <summary>
        /// Saves the specified man.
        /// </summary>
        /// <param name="man">The man.</param>
        /// <param name="beleg">The beleg.</param>
        public static void Save(Mandant man, Beleg beleg)
        {
            // Gathers the working lists of all positions and parts. Lists not yet loaded are read
            // from the database through GetAbf.
            var reservierungen = GetReservierungenList(man, beleg);
            // When no reservations exist anywhere in the document, ReservierungData.Save is not
            // called at all.
            if (!reservierungen.Any())
                return;
            //Save
            ReservierungData.Save(man, reservierungen);
        }

        /// <summary>
        /// Deletes the specified man.
        /// </summary>
        /// <param name="man">The man.</param>
        /// <param name="belPos">The bel position.</param>
        /// <param name="TemporaerOnly">if set to <c>true</c> [temporaer only].</param>
        public static void Delete(Mandant man, BelegPosition belPos, bool TemporaerOnly)
        {
            // GetAbf may load rows from the database first. The position's working list is not
            // changed by the delete.
            var reservierungen = GetAbf(man, belPos);
            if (!reservierungen.Any())
                return;
            //Delete if TemporaerOnly
            if (TemporaerOnly)
                ReservierungData.Delete(man, reservierungen.Where(p => p.IstTemporaer).ToList());
            else
                ReservierungData.Delete(man, reservierungen);
        }
        /// <summary>
        /// Deletes the specified man.
        /// </summary>
        /// <param name="man">The man.</param>
        /// <param name="belPos">The bel position.</param>
        public static void Delete(Mandant man, BelegPosition belPos)
        {
            var reservierungen = GetAbf(man, belPos);
            if (!reservierungen.Any())
                return;
            //Delete
            ReservierungData.Delete(man, reservierungen);
        }

        /// <summary>
        /// Transforms the specified man.
        /// </summary>
        /// <param name="man">The man.</param>
        /// <param name="belPos">The bel position.</param>
        public static void Transform(Mandant man, BelegPosition belPos)
        {
            // A fresh ErfassungsKey is created on every call and set on both the document and the
            // position, whatever the Wirkung turns out to be.
            var key = ReservierungsFunctions.CreateErfassungsKey(man);
            ReservierungsFunctions.SetBelegErfassungsKey(belPos.Parent, key);
            ReservierungsFunctions.SetBelegPositionErfassungsKey(belPos, key);

            // Only KeineAberUebernahmeAusRefBeleg triggers the copy. Through GetWirkung(belPos), a
            // reference position that already has reservations under the same Wirkung yields Keine
            // instead.
            var wirkung = GetWirkung(man, belPos);
            if (wirkung == ReservierungWirkung.KeineAberUebernahmeAusRefBeleg)
            {
                //Transformieren
                var reservierungen = ReservierungData.GetList(man, DispositionsTyp.Abfall, 0, belPos.HandleReferenz, 0, 0);
                reservierungen.ForEach(r =>
                {
                    // Clears the identity fields so the copies no longer carry the referenced
                    // document's ids. UpdateKeys below fills BelId, BelPosId and VorPosId for this
                    // position again.
                    r.BelId = 0;
                    r.BelPosId = 0;
                    r.VorPosId = 0;
                    r.ReservierungsId = 0;
                    r.ReservierungWirkung = wirkung;
                    r.IstTemporaer = true;
                    r.ErfassungsKey = key;
                    r.ErstelltDatum = DateTime.Now;
                    // Liefertermin is cleared here, and UpdateKeys later sets it to the position's
                    // own Liefertermin.
                    r.Liefertermin = null;
                });
                // The whole copied list becomes the working list before any keys are stamped, so
                // parts can pick their share from it.
                ReservierungsFunctions.SetReservierungenAbf(belPos, reservierungen, false);
                // For a variable BOM, each part takes the copies whose BelPosStId equals the
                // part's HandleReferenz and stores its own share.
                if (belPos.Stuecklistentyp == Stuecklistentyp.VariableStueckliste)
                    Transform(man, belPos.Stueckliste, reservierungen);
                // Re-reads the working list, stamps this position's keys and saves it. Keys must
                // be stamped before the save so the stored rows carry this document's ids.
                reservierungen = ReservierungsFunctions.GetReservierungenAbf(belPos, false);
                UpdateKeys(man, belPos, reservierungen);
                ReservierungData.Save(man, reservierungen, false);
                ReservierungsFunctions.SetReservierungenAbf(belPos, reservierungen, false);
            }
            // A PropertyManager value, read by numeric id and converted to bool, switches the
            // automatic Lagerplatz allocation on. This step runs whatever the Wirkung is.
            var doChargeCauto = ConversionHelper.ToBoolean(man.PropertyManager.GetValue(250209322));
            if (doChargeCauto)
            {
                var chargenZuordnung = belPos.Lagerplatz.Where(x => x.ChargenCollection.Count > 0).ToList();
                // If any Lagerplatz of the position already has a ChargenCollection entry, the
                // existing allocation is left untouched.
                if (chargenZuordnung.Count > 0) //bereits Chargenzuordnung vorhanden -> nicht überschreiben
                    return;
                FillChargenCollection(man, belPos);
            }
        }

        /// <summary>
        /// Transforms the specified man.
        /// </summary>
        /// <param name="man">The man.</param>
        /// <param name="stckn">The TCK ns.</param>
        /// <param name="resList">The resource list.</param>
        private static void Transform(Mandant man, BelegStuecklisteCollection stckn, ReservierungenList resList)
        {
            // Works depth-first: nested variable parts are processed before the part itself, and
            // every part gets its own list.
            foreach (var stck in stckn)
            {
                if (stck.Stuecklistentyp == Stuecklistentyp.VariableStueckliste)
                    Transform(man, stck.Stuecklisten, resList);
                var reservierungen = new ReservierungenList();
                // Matches on the part's HandleReferenz, because the copies still hold the part id
                // from the referenced document.
                reservierungen.AddRange(resList.Where(r => r.BelPosStId != null && r.BelPosStId == stck.HandleReferenz));
                // SetAbf replaces BelPosStId with this part's Handle or HandleNew, then the list
                // is saved and stored again as the working list.
                SetAbf(man, stck, reservierungen);
                reservierungen = ReservierungsFunctions.GetReservierungenAbf(stck, false);
                ReservierungData.Save(man, reservierungen, false);
                ReservierungsFunctions.SetReservierungenAbf(stck, reservierungen, false);
            }
        }
        /// <summary>
        /// Fills the chargen collection.
        /// </summary>
        /// <param name="man">The man.</param>
        /// <param name="belPos">The bel position.</param>
        private static void FillChargenCollection(Mandant man, BelegPosition belPos)
        {
            // Only Lieferartikel and Frei positions are allocated; Ressource positions return
            // here, even though Load distributes reservations to them.
            if (belPos.Positionstyp != Positionstyp.Lieferartikel && belPos.Positionstyp != Positionstyp.Frei)
                return;
            // A variable BOM allocates on its parts only, and the position's own Lagerplatz is
            // left unchanged.
            if (belPos.Stuecklistentyp == Stuecklistentyp.VariableStueckliste)
            {
                FillChargenCollection(man, belPos.Stueckliste);
                return;
            }
            // Reads a PropertyManager value by numeric id and casts it to
            // ReservierungDatenherkunftBestand; it chooses between Lagerbestand and
            // Versandeinheiten stock.
            var datenHerkunft = (ReservierungDatenherkunftBestand)ConversionHelper.ToInt16(man.PropertyManager.GetValue(250209339));
            // True when ChargenPflicht is 3, or when the source is Versandeinheiten and
            // ChargenPflicht is nonzero. Example: ChargenPflicht 1 with Lagerbestand gives false
            // and uses the plain quantity path.
            bool bestHasEinheiten = belPos.ChargenPflicht == 3 || (datenHerkunft== ReservierungDatenherkunftBestand.Versandeinheiten && belPos.ChargenPflicht != 0);
            var reservierungen = GetAbf(man, belPos);
            // Without reservations, the position's Lagerplatz is left as it was.
            if (reservierungen == null || !reservierungen.Any())
                return;
            var artikel = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, belPos.Artikelnummer, true);
            var filiale = belPos.AuspraegungsHandle;
            // The negated setting is passed both to GetLagerOrte and to every stock query below.
            bool auchMengeOhneChargen = !ConversionHelper.ToBoolean(man.PropertyManager.GetValue(250209320));
            var lagerOrte =  ReservierungData.GetLagerOrte(man, DispositionsTyp.Abfall, auchMengeOhneChargen);

            MengePositionItemCollection menCol;
            MengePositionItemCollection result = new MengePositionItemCollection();

            //von Charge
            LagerPositionCollection lagPosCol;

            if (bestHasEinheiten)
            {
                // Lagerbestand reads charge stock and any other source reads Versandeinheiten
                // stock. In both cases the charges of all reservations are requested in one call.
                menCol = datenHerkunft == ReservierungDatenherkunftBestand.Lagerbestand ?
                    LagerbestandData.GetChargeBestand(man, artikel, filiale, reservierungen.Select(r => r.Charge).ToArray(), null, lagerOrte, auchMengeOhneChargen)
                    : LagerbestandData.GetVersandeinheitenChargeBestand(man, artikel, filiale, reservierungen.Select(r => r.Charge).ToArray(), null, lagerOrte, auchMengeOhneChargen);
                foreach (var res in reservierungen)
                {
                    MengePositionItemCollection mengePositionItems = new MengePositionItemCollection();
                    // A reservation with PlatzID above 0 that matches an item pulls only from that
                    // item. Otherwise it pulls from the whole menCol, which is the same instance
                    // for every reservation in the loop.
                    if (res.PlatzID.GetValueOrDefault() > 0 && menCol.Exists(b => b.LagerPlatzId == res.PlatzID.GetValueOrDefault()))
                        mengePositionItems.Add(menCol.Find(b => b.LagerPlatzId == res.PlatzID.GetValueOrDefault()));
                    else
                        mengePositionItems = menCol;
                    // The request carries the reservation's Charge and MengeBasis, with a null
                    // MengeBasis read as 0. Each pulled part is merged into result.
                    result.Merge(mengePositionItems.Pull(new ChargePositionItem { Charge = res.Charge, Menge = res.MengeBasis.GetValueOrDefault() }));
                }
            }
            else
            {
                menCol = datenHerkunft == ReservierungDatenherkunftBestand.Lagerbestand ?
                    LagerbestandData.GetLagerBestand(man, artikel, filiale, null, lagerOrte, auchMengeOhneChargen)
                    : LagerbestandData.GetVersandeinheitenBestand(man, artikel, filiale, null, lagerOrte, auchMengeOhneChargen);
                // Without unit tracking, only each reservation's MengeBasis is pulled from total
                // stock; Charge and PlatzID are not used.
                foreach (var res in reservierungen)
                    result.Merge(menCol.Pull(new MengePositionItem { MengeBasis = res.MengeBasis.GetValueOrDefault() }));
            }

            // Turns each merged item into a LagerPosition and converts MengeBasis into the
            // position's Mengenart. The Kurzbezeichnung of the storage place also serves as the
            // collection key.
            lagPosCol = new LagerPositionCollection();
            foreach (var item in result)
            {
                LagerPosition lagPos = item.ToLagerPosition();
                lagPos.Menge = new MengenCalculator(artikel).GetMenge(lagPos.MengeBasis, (ArtikelMengenart)(short)belPos.Mengenart, false);
                lagPos.Kurzbezeichnung = LagerData.LagerplatzToKurzbezeichnung(man, lagPos.PlatzHandle);
                lagPosCol.Add(lagPos, lagPos.Kurzbezeichnung);
            }
            // Replaces the whole Lagerplatz collection, so earlier entries on the position are
            // dropped.
            belPos.Lagerplatz = lagPosCol;
        }
        /// <summary>
        /// Fills the chargen collection.
        /// </summary>
        /// <param name="man">The man.</param>
        /// <param name="stckn">The TCK ns.</param>
        private static void FillChargenCollection(Mandant man, BelegStuecklisteCollection stckn)
        {
            foreach (var stck in stckn)
            {
                // Nested variable parts are handled recursively, and the variable part itself
                // receives no allocation.
                if (stck.Stuecklistentyp == Stuecklistentyp.VariableStueckliste)
                {
                    FillChargenCollection(man, stck.Stuecklisten);
                    continue;
                }
                // The source setting, article and storage places are read again for each part.
                var datenHerkunft = (ReservierungDatenherkunftBestand)ConversionHelper.ToInt16(man.PropertyManager.GetValue(250209339));
                var reservierungen = GetAbf(man, stck);
                var artikel = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, stck.Artikelnummer, true);
                var filiale = stck.AuspraegungsHandle;
                bool auchMengeOhneChargen = !ConversionHelper.ToBoolean(man.PropertyManager.GetValue(250209320));
                var lagerOrte =  ReservierungData.GetLagerOrte(man, DispositionsTyp.Abfall, auchMengeOhneChargen);

                MengePositionItemCollection menCol;
                MengePositionItemCollection result = new MengePositionItemCollection();
                // Only ChargenPflicht 3 takes the charge path here; unlike the position overload,
                // the Versandeinheiten source does not select it.
                if (stck.ChargenPflicht == 3)
                {
                    LagerPosition[] lagerpositionenUndNummernEintrag = stck.Lagerplatz.Where(x => x.ChargenCollection.Count > 0).ToArray();
                    if (lagerpositionenUndNummernEintrag.Length > 0) //bereits Chargenzuordnung vorhanden -> nicht überschreiben
                        return;
                    menCol = datenHerkunft == ReservierungDatenherkunftBestand.Lagerbestand ?
                        LagerbestandData.GetChargeBestand(man, artikel, filiale, reservierungen.Select(r => r.Charge).ToArray(), null, lagerOrte, auchMengeOhneChargen)
                        : LagerbestandData.GetVersandeinheitenChargeBestand(man, artikel, filiale, reservierungen.Select(r => r.Charge).ToArray(), null, lagerOrte, auchMengeOhneChargen);

                    foreach (var res in reservierungen)
                    {
                        MengePositionItemCollection mengePositionItems = new MengePositionItemCollection();
                        // Uses the same PlatzID rule as the position overload: a matching storage
                        // place alone, or else the shared menCol.
                        if (res.PlatzID.GetValueOrDefault() > 0 && menCol.Exists(b => b.LagerPlatzId == res.PlatzID.GetValueOrDefault()))
                            mengePositionItems.Add(menCol.Find(b => b.LagerPlatzId == res.PlatzID.GetValueOrDefault()));
                        else
                            mengePositionItems = menCol;
                        result.Merge(mengePositionItems.Pull(new ChargePositionItem { Charge = res.Charge, Menge = res.MengeBasis.GetValueOrDefault() }));
                    }
                }
                else
                {
                    // The non-charge path checks for existing SeriennummernEintraege instead of
                    // ChargenCollection entries.
                    LagerPosition[] lagerpositionenUndNummernEintrag = stck.Lagerplatz.Where(x => x.SeriennummernEintraege.Count > 0).ToArray();
                    if (lagerpositionenUndNummernEintrag.Length > 0) //bereits Seriennummernzuordnung vorhanden -> nicht überschreiben
                        return;
                    menCol = datenHerkunft == ReservierungDatenherkunftBestand.Lagerbestand ?
                        LagerbestandData.GetLagerBestand(man, artikel, stck.AuspraegungsHandle, null, lagerOrte, auchMengeOhneChargen)
                        : LagerbestandData.GetVersandeinheitenBestand(man, artikel, stck.AuspraegungsHandle, null, lagerOrte, auchMengeOhneChargen);

                    foreach (var res in reservierungen)
                        result.Merge(menCol.Pull(new MengePositionItem { MengeBasis = res.MengeBasis.GetValueOrDefault() }));
                }
                LagerPositionCollection lagPosCol = new LagerPositionCollection();
                foreach (var item in result)
                {
                    LagerPosition lagPos = item.ToLagerPosition();
                    // Quantities are converted with the fixed ArtikelMengenart.LagerVKPreis rather
                    // than a Mengenart taken from the part.
                    lagPos.Menge = new MengenCalculator(artikel).GetMenge(lagPos.MengeBasis, ArtikelMengenart.LagerVKPreis, false);
                    lagPos.Kurzbezeichnung = LagerData.LagerplatzToKurzbezeichnung(man, lagPos.PlatzHandle);
                    lagPosCol.Add(lagPos, lagPos.Kurzbezeichnung);
                }
                // Replaces the part's whole Lagerplatz collection.
                stck.Lagerplatz = lagPosCol;
            }
        }

        /// <summary>
        /// Gets the reservierungen list.
        /// </summary>
        /// <param name="man">The man.</param>
        /// <param name="beleg">The beleg.</param>
        /// <returns></returns>
        public static ReservierungenList GetReservierungenList(Mandant man, Beleg beleg)
        {
            // Flattens all reservations of the document. Positions of every Positionstyp are
            // included, unlike in Load.
            var resList = new ReservierungenList();
            foreach (var pos in beleg.Positionen)
            {
                // A variable position contributes only its parts' lists, collected recursively,
                // and not a list of its own.
                if (pos.Stuecklistentyp == Stuecklistentyp.VariableStueckliste)
                {
                    foreach (var stck in pos.Stueckliste)
                        resList.AddRange(GetReservierungenList(man, stck));
                }
                else
                    resList.AddRange(GetAbf(man, pos));
            }
            return resList;
        }
        /// <summary>
        /// Gets the reservierungen list.
        /// </summary>
        /// <param name="man">The man.</param>
        /// <param name="stck">The TCK.</param>
        /// <returns></returns>
        internal static ReservierungenList GetReservierungenList(Mandant man, BelegStueckliste stck)
        {
            var resList = new ReservierungenList();
            // A variable part contributes only its nested parts' lists.
            if (stck.Stuecklistentyp == Stuecklistentyp.VariableStueckliste)
            {
                foreach (var stck1 in stck.Stuecklisten)
                    resList.AddRange(GetReservierungenList(man, stck1));
                return resList;
            }
            resList.AddRange(GetAbf(man, stck));
            return resList;
        }

        /// <summary>
        /// Updates the keys.
        /// </summary>
        /// <param name="man">The man.</param>
        /// <param name="beleg">The beleg.</param>
        public static void UpdateKeys(Mandant man, Beleg beleg)
        {
            //Loop through Positionen
            foreach (var pos in beleg.Positionen)
            {
                // Variable positions key each direct part; nested parts are keyed inside
                // UpdateKeys for the part.
                if (pos.Stuecklistentyp == Stuecklistentyp.VariableStueckliste)
                {
                    foreach (var stck in pos.Stueckliste)
                    {
                        // Keys this part's own list; nested parts key their own lists below.
                        var resList = GetAbf(man, stck);
                        UpdateKeys(man, stck, resList);
                    }
                }
                else
                {
                    // GetAbf may load the list from the database before the keys are stamped.
                    var resList = GetAbf(man, pos);
                    UpdateKeys(man, pos, resList);
                }
            }
        }
        /// <summary>
        /// Updates the keys.
        /// </summary>
        /// <param name="man">The man.</param>
        /// <param name="belPos">The bel position.</param>
        /// <param name="resList">The resource list.</param>
        public static void UpdateKeys(Mandant man, BelegPosition belPos, ReservierungenList resList)
        {
            // Overwrites the keys on every reservation, so lists copied or moved from elsewhere
            // take this position's ids.
            foreach(var res in resList)
            {
                res.Mandant = man.Id;
                res.Type = DispositionsTyp.Abfall;
                // Unsaved objects have Handle 0, so HandleNew is used. Example: Parent.Handle 0
                // and HandleNew 5 give BelId 5; the same rule applies to BelPosId and VorPosId.
                res.BelId = belPos.Parent.Handle > 0 ? belPos.Parent.Handle : belPos.Parent.HandleNew;
                res.BelPosId = belPos.Handle > 0 ? belPos.Handle : belPos.HandleNew;
                res.VorPosId = belPos.VorgangspositionsHandle > 0 ? belPos.VorgangspositionsHandle : belPos.VorgangspositionsHandleNew;
                res.StatusBenutzer = man.Benutzer.Name;
                res.StatusDatum = DateTime.Now;
                // Liefertermin always follows the position's value, replacing whatever the
                // reservation held before.
                res.Liefertermin = belPos.Liefertermin;
            }
        }
        /// <summary>
        /// Updates the keys.
        /// </summary>
        /// <param name="man">The man.</param>
        /// <param name="stck">The TCK.</param>
        /// <param name="resList">The resource list.</param>
        public static void UpdateKeys(Mandant man, BelegStueckliste stck, ReservierungenList resList)
        {
            //verarbeitet VAR-Stückl in VAR-Stückl
            if (stck.Stuecklistentyp == Stuecklistentyp.VariableStueckliste)
            {
                // Nested parts are keyed first, each with its own list, so they keep their own part
                // id.
                foreach (var stck1 in stck.Stuecklisten)
                    UpdateKeys(man, stck1, GetAbf(man, stck1));
            }
            // The part's reservations take the parent position's ids first; that call leaves
            // BelPosStId untouched.
            UpdateKeys(man, stck.Parent, resList);
            // BelPosStId is set afterwards to the part's Handle, or to HandleNew while the part is
            // unsaved.
            foreach (var res in resList)
                res.BelPosStId = stck.Handle > 0 ? stck.Handle : stck.HandleNew;
        }
    }
}
