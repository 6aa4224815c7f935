/*
 * Checks whether a sales or outgoing document may be saved, given the stock reservations on its
 * articles, and records each refusal as error 25020 in the error collection that is passed in.
 * ValidateReservierungen(Mandant, Beleg) is the entry point: it decides from the document type's
 * reservation effect and stock movement type whether any check is needed. It then validates each
 * new article position and recurses through resolved bill-of-material components. Each item is
 * checked first against its own reservation entries: quantity, open reservation and batch release
 * status. Then the planned withdrawal is compared with the stock not blocked by other
 * reservations, either per batch or as a summed quantity.
 */
using System;
using System.Data;
using System.Linq;
using System.Collections.Generic;

using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Shared;

using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.OfficeLine.Wawi.Basic;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;

using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.Data.Data;
using belnetor.Shared.FromSage;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Reservierung.Data;
using static belnetor.Sage100.Integration.Reservierung.Const.Enums;
using belnetor.Sage100.Integration.Reservierung.Items;
using belnetor.Sage100.Integration.Lager;

namespace belnetor.Sage100.Integration.Reservierung.Helper
{
    using DataSchemaHelper = belnetor.Shared.Data.Data.DataSchemaHelper;
    /// <summary>
    /// Stateless holder of static checks; every method receives the Mandant and reads its settings
    /// and database connection from it.
    /// </summary>
    public class ReservierungValidator
    {
        
        #region LagerentnahmeValidator
        
        /// <summary>
        /// Compares each batch to be withdrawn with the free stock of that batch. Batches already
        /// covered by the document's own reservations (localReserv) or without any reservation
        /// entry are not checked. A batch is only refused when its quantity exceeds
        /// ReservableBestand.
        /// </summary>
        private static bool AllowEntnahmeChargen(Mandant man, ArtikelItem artItem, int auspraegungId, List<ChargenEintrag> chargen, ReservierungenInfoList localReserv, ApplicationStateInfo errors)
        {
            // Batch numbers are collected once so that the stock query and the reservation query
            // cover exactly the batches of this withdrawal.
            string[] chargenStr = chargen.Select(c => c.Charge).ToArray();

            // 6.1 Bestandssuchlauf für den zu prüfenden Artikel
            bool unternehmensbestandIsFehlerhaft = !ConversionHelper.ToBoolean(man.PropertyManager.GetValue(250209320));

            // 6.1.1 ReservierungDatenherkunftBestand = 0 (Default: Lagerbestand)
            ReservierungDatenherkunftBestand datenherkunftBestand = (ReservierungDatenherkunftBestand)ConversionHelper.ToInt16(man.PropertyManager.GetValue(250209339));
            // The mandant setting picks the stock source: plain warehouse stock, or stock counted
            // by shipping units. The negated flag from the other setting is passed through
            // unchanged to either query.
            MengePositionItemCollection bestand = datenherkunftBestand == ReservierungDatenherkunftBestand.Lagerbestand ?
                LagerbestandData.GetChargeBestand(man, artItem, auspraegungId, chargenStr, null, null, unternehmensbestandIsFehlerhaft)
                : LagerbestandData.GetVersandeinheitenChargeBestand(man, artItem, auspraegungId, chargenStr, null, null, unternehmensbestandIsFehlerhaft);

            // 6.2 Reservierungen für Artikel laden
            ReservierungenInfoList reservierungen = ReservierungInfoData.GetReservierungInfo(man, artItem, auspraegungId, bestand, chargenStr, null);

            // 7 Vergleiche Bestand und Entnahme für jede Position
            foreach (var ch in chargen)
            {   
                // Reservierung bereits im Beleg berücksichtigt?
                ReservierungInfo belegInfoRes = localReserv.Find(r => r.Charge.ToLower() == ch.Charge.ToLower());
                // Case-insensitive match on the batch number; a batch with a reservation in this
                // document is already validated by the reservation checks and is skipped here.
                if (belegInfoRes != null)
                {
                    continue;
                }
                
                // Reservations are looked up in the list built from the stock query above, so only
                // batches found there can be refused.
                ReservierungInfo entnahmeRes = reservierungen.Find(r => r.Charge.ToLower() == ch.Charge.ToLower());
                if (entnahmeRes == null)
                {
                    // Keine Reservierungen gefunden
                    continue;
                }

                // Example: withdrawing 10 of a batch whose ReservableBestand is 6 records the
                // error. Reserved is only shown in the message and does not affect the decision.
                if (ch.Menge > entnahmeRes.ReservableBestand)
                {
                    // 8 Entnahmeprüfung Fehlermeldung
                    errors.AppendError(25020, $"Artikel {artItem.Artikelnummer}: Charge '{ch.Charge}' ist reserviert! Benötigt: {ch.Menge}, Reserviert: {entnahmeRes.Reserved}, Verwendbar: {entnahmeRes.ReservableBestand}");
                }
            }

            // The result is taken from the shared collection's error count, not from a local flag,
            // so it also reflects errors recorded there before this call.
            bool ret = errors.NumberOfErrors == 0;
            return ret;
        }

        /// <summary>
        /// Quantity check for articles without batch-level handling: the whole withdrawal is
        /// compared with the sum of free stock over all reservation entries of the article and
        /// variant.
        /// </summary>
        private static bool AllowEntnahme(Mandant man, decimal mengeBasis, ArtikelItem artItem, int auspraegungId, ApplicationStateInfo errors)
        {
            // 6.1 Bestandssuchlauf für den zu prüfenden Artikel
            bool unternehmensbestandIsFehlerhaft = !ConversionHelper.ToBoolean(man.PropertyManager.GetValue(250209320));

            // 6.1.1 ReservierungDatenherkunftBestand = 0 (Default: Lagerbestand)
            ReservierungDatenherkunftBestand datenherkunftBestand = (ReservierungDatenherkunftBestand)ConversionHelper.ToInt16(man.PropertyManager.GetValue(250209339));
            MengePositionItemCollection bestand = datenherkunftBestand == ReservierungDatenherkunftBestand.Lagerbestand ?
                LagerbestandData.GetLagerBestand(man, artItem, auspraegungId, null, null, unternehmensbestandIsFehlerhaft)
                : LagerbestandData.GetVersandeinheitenBestand(man, artItem, auspraegungId, null, null, unternehmensbestandIsFehlerhaft);

            // 6.2 Reservierungen für Artikel laden
            ReservierungenInfoList reservierungen = ReservierungInfoData.GetReservierungInfo(man, artItem, auspraegungId, null, bestand, null);

            // 7 vergleiche Bestand und Entnahme für jede Position
            MengenCalculator mengenCalc = new MengenCalculator(artItem);
            // Reserved and usable quantities are summed over every entry. For example, entries
            // with 2 and 1 usable give 3, and a withdrawal of 5 base units is refused.
            decimal reserviert = reservierungen.Sum(r => r.Reserved);
            decimal verwendbar = reservierungen.Sum(r => r.ReservableBestand);
            // The position's base quantity is run through the article's MengenCalculator before
            // the comparison, so both sides are in the unit the reservation entries use.
            decimal entnahme = mengenCalc.GetMenge(mengeBasis, ArtikelMengenart.BasisMenge, false);
            if (entnahme > verwendbar)
                errors.AppendError(25020, $"Artikel {artItem.Artikelnummer}: Bestand reserviert! Benötigt: {entnahme}, Reserviert: {reserviert}, Verwendbar: {verwendbar}");

            // 8 Entnahmeprüfung Fehlermeldung
            return errors.NumberOfErrors == 0;
        }
        
        #endregion

        #region AbgangsbelegValidation
        /// <summary>
        /// Returns true when no check is needed or every checked position passes; errors go to each
        /// position's parent error collection.
        /// </summary>
        public static bool ValidateReservierungen(Mandant man, Beleg beleg)
        {            
            // With no reservation effect, the check still runs when the document type has a
            // delivered-statistics effect of 1. It also runs when no positive movement type is
            // configured or that movement type has USER_MitPruefungReservierung set to true.
            ReservierungWirkung wirkung = ReservierungDataAbf.GetWirkung(man, beleg);
            if (wirkung == ReservierungWirkung.Keine || wirkung == ReservierungWirkung.KeineAberUebernahmeAusRefBeleg)
            {
                // Any value other than 1 means the document does not deliver goods in this sense,
                // so nothing is checked.
                if (beleg.Belegart.GleichgewichtsStatistikGeliefertWirkung != 1)
                {
                    return true;
                }

                // An empty or whitespace movement type skips the user-property test and falls
                // through to full validation.
                if (!string.IsNullOrWhiteSpace(beleg.Belegart.LagerbewegungsartPositiv))
                {                    
                    Lagerbewegungsart la = new Lagerbewegungsart(man, beleg.Belegdatum) { Bewegungsart = beleg.Belegart.LagerbewegungsartPositiv };

                    // The user property must both exist and convert to true; a missing property is
                    // treated like false.
                    if (!la.UserProperties(man).Contains("USER_MitPruefungReservierung")) 
                    {                    
                        return true;
                    }

                    if (!ConversionHelper.ToBoolean(la.UserProperties(man)["USER_MitPruefungReservierung"].Value)) 
                    {                    
                        return true;
                    }
                }
            }
                                  
            // 3 Reservierungen für Artikel abfragen für gesamten Beleg
            bool ret = true;
            // Only article positions with Handle 0 are validated. Because &= evaluates its right
            // side every time, every such position is checked and can record its own error even
            // after an earlier one failed.
            foreach (var pos in beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel && p.Handle == 0))
            {
                // The document-level entry always validates with the sales disposition type, so
                // the release-status check uses the sales setting.
                ret &= ValidateReservierungen(man, pos, wirkung, DispositionsTyp.Vk);
            }
                       
            return ret;
        }

        /// <summary>
        /// Validates one position. It returns false on the first failed reservation check. If the
        /// document type and account have reservations enabled, it either recurses into resolved
        /// components or, depending on the effect, ends without a stock check. Otherwise the
        /// withdrawal itself is checked.
        /// </summary>
        private static bool ValidateReservierungen(Mandant man, BelegPosition pos, ReservierungWirkung wirkung, DispositionsTyp dispoTyp)
        {
            // Dienstleistungen und Deaktivierte Positionen nicht prüfen
            if ((pos.Positionstyp != Positionstyp.Artikel &&
                pos.Positionstyp != Positionstyp.Lohn) ||
                (!pos.HatLagerfuehrung && pos.Stuecklistentyp != Stuecklistentyp.Auflosung))
                return true;

            // 4 Reservierungen der Position
            ReservierungenInfoList resInfo = Data.ReservierungInfoDataAbf.Get(man, pos, false);                        
            // This overload receives the position, so the per-storage-place batch quantities are
            // checked before the general reservation checks.
            bool ret = ValidateReservierungen(man, resInfo, dispoTyp, wirkung, $"Pos. {pos.Positionsnummer}", pos.Parent.Errors, pos);
            if (!ret)
                return false;


            // 5 Entnahme Einstellung Reservierung
            if (ReservierungDataAbf.BelegartMitReservierung(man, pos.Parent.Kennzeichen, pos.Parent.A0Konto, pos.Artikelnummer, pos.Parent.Erfassungsart))
            {
                // 5.1 Stueckliste
                if (pos.Stuecklistentyp == Stuecklistentyp.Auflosung)
                {
                    // With &&, evaluation stops at the first failing component, so later
                    // components record no errors; this differs from the position loop in the
                    // entry method.
                    bool ok = true;
                    foreach (BelegStueckliste stck in pos.Stueckliste)
                    {
                        ok = ok && ValidateReservierungen(man, stck, wirkung, dispoTyp);
                    }
                    // For a resolved bill of material, the position's own article is not checked
                    // against stock; only its components are.
                    return ok;
                }
                                
                
                // 6 Bestandsuchlauf
                if (wirkung >= 0)
                {
                    // 6.1 Einstellung keine Entnahme
                    return true;
                }
            }

            // 6.1 Artikelinfo
            ArtikelItem artItem = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, pos.Artikelnummer, true);

            // 7  Entnahme prüfung
            bool entnahmeOk;            
            // Positions with ChargenPflicht 3 are checked per batch; all others are checked by
            // summed quantity.
            if (pos.ChargenPflicht == 3)
            {
                // Batches from all storage places of the position are flattened into one list, so
                // the same batch on two places appears twice.
                List<ChargenEintrag> chargen = pos.Lagerplatz.ChargenFlat().ToList();
                entnahmeOk = AllowEntnahmeChargen(man, artItem, pos.AuspraegungsHandle, chargen, resInfo, pos.Parent.Errors);
            }
            else
            {
                // When the position already has reservation entries, the stock comparison is
                // skipped and the position passes here; AllowEntnahme only runs for positions
                // without any reservation.
                entnahmeOk = resInfo.Any() || AllowEntnahme(man, pos.MengeBasis, artItem, pos.AuspraegungsHandle, pos.Parent.Errors);
            }

            return entnahmeOk;
        }

        /// <summary>
        /// Component counterpart of the position check; errors go to the document two levels up
        /// (component, position, document).
        /// </summary>
        private static bool ValidateReservierungen(Mandant man, BelegStueckliste stck, ReservierungWirkung wirkung, DispositionsTyp dispoTyp)
        {
            // 5 Stueckliste Mehrstufig?
            if (stck.Stuecklistentyp == Stuecklistentyp.Auflosung)
            {
                // Multi-level components recurse into their sub-lists; a resolved component is not
                // checked itself, and the first failure stops the loop.
                bool ok = true;
                foreach (BelegStueckliste s in stck.Stuecklisten)
                    ok = ok && ValidateReservierungen(man, s, wirkung, dispoTyp);
                return ok;
            }

            // 5 Reservierungen für Artikel abfragen
            ReservierungenInfoList resInfo = Data.ReservierungInfoDataAbf.Get(man, stck, false);                        
            // Uses the overload without per-storage-place batch checks; the prefix names the
            // parent position number and the component handle.
            bool ret = ValidateReservierungen(man, resInfo, dispoTyp, wirkung, $"Pos. {stck.Parent.Positionsnummer}, Stck {stck.Handle}: ", stck.Parent.Parent.Errors);
            if (!ret)
                return false;

            // 6.1 Artikelinfo
            ArtikelItem artItem = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, stck.Artikelnummer, true);

            // 7  Entnahme prüfung
            bool entnahmeOk;
            // Same split as for positions: ChargenPflicht 3 means a per-batch check, otherwise a
            // summed check unless reservation entries exist.
            if (stck.ChargenPflicht == 3)
            {
                List<ChargenEintrag> chargen = stck.Lagerplatz.ChargenFlat().ToList();
                entnahmeOk = AllowEntnahmeChargen(man, artItem, stck.AuspraegungsHandle, chargen, resInfo, stck.Parent.Parent.Errors);
            }
            else
            {
                entnahmeOk = resInfo.Any() || AllowEntnahme(man, stck.MengeBasis, artItem, stck.AuspraegungsHandle, stck.Parent.Parent.Errors);
            }

            return entnahmeOk;
        }

        /// <summary>
        /// Before the general checks, each batch quantity on a storage place that allows sales
        /// reservations must fit into ReservableBestand plus this entry's own Reserve. For example,
        /// 8 against 5 plus 2 is refused. Batch numbers are compared case-sensitively here, and the
        /// first violation ends the check.
        /// </summary>
        private static bool ValidateReservierungen(Mandant man, ReservierungenInfoList resInfo, DispositionsTyp dispositionsTyp, ReservierungWirkung wirkung, string objectPrefix, ApplicationStateInfo errors, BelegPosition pos)
        {
            // The null-conditional count yields null for a missing collection, and null > 0 is
            // false, so such places are skipped.
            foreach (var lagerplatz in pos.Lagerplatz.Where(lp => lp.ChargenCollection?.Count > 0).ToList())
            {
                // The location flag is read from the database once for each storage place with
                // batches.
                if (!PlatzIdReservierungVkAllowed(man, lagerplatz.PlatzHandle))
                {
                    // Lagerplatz überspringen, weil der Lagerort keine Reservierung unterstützt
                    continue;
                }
                                                 
                foreach (var charge in lagerplatz.ChargenCollection)
                {
                    foreach (var ri in resInfo.Where(r => r.Charge == charge.Charge))
                    {
                        if (charge.Menge > ri.ReservableBestand + ri.Reserve)
                        {
                            errors.AppendError(25020, $"Menge {charge.Menge} für {objectPrefix} Charge {charge.Charge} nicht verwendbar: {ri.CaptionString()}, reserviert {ri.Reserved}, verfügbar {ri.ReservableBestand}");
                            return false;
                        }
                    }
                }
            }         

            // When every batch fits, the decision is left to the general reservation checks.
            return ValidateReservierungen(man, resInfo, dispositionsTyp, wirkung, objectPrefix, errors);
        }

        /// <summary>
        /// Checks only entries with a positive Reserve, returning at the first violation. The
        /// comparisons with ReservierungWirkung.Keine depend on the enum's numeric order: values
        /// above it create reservations, values below it consume them.
        /// </summary>
        private static bool ValidateReservierungen(Mandant man, ReservierungenInfoList resInfo, DispositionsTyp dispositionsTyp, ReservierungWirkung wirkung, string objectPrefix, ApplicationStateInfo errors)
        {
            foreach (var ri in resInfo.Where(r => r.Reserve > 0))
            {
                // A new reservation may not exceed the free stock: Reserve 7 against
                // ReservableBestand 5 is refused.
                if (wirkung > ReservierungWirkung.Keine)
                {
                    if (ri.Reserve > ri.ReservableBestand)
                    {
                        errors.AppendError(25020, $"Menge {ri.Reserve} für {objectPrefix} nicht reservierbar: {ri.CaptionString()}, reserviert {ri.Reserved}, verfügbar {ri.ReservableBestand}");
                        return false;
                    }
                }
                // A consuming document may only use what remains open. With Reserved 10 and
                // ReservationUsed 4, a Reserve of 7 exceeds the remaining 6 and is refused.
                if (wirkung < ReservierungWirkung.Keine)
                {
                    if (ri.Reserve > ri.Reserved - ri.ReservationUsed)
                    {
                        errors.AppendError(25020, $"{objectPrefix}: Reservierung wurde bereits aufgelöst: {ri.CaptionString()}, reserviert {ri.Reserve}, verfügbar {ri.ReservableBestand}");
                        return false;
                    }
                }

                // 7.1.2.4.1 Freigabestatus der Charge prüfen (Verkauf)
                if (dispositionsTyp == DispositionsTyp.Vk && !FresigabeStatusAllowedVk(man, ri))
                {
                    // Sales uses the release-status setting read in FresigabeStatusAllowedVk; the
                    // entry's batch status is shown in the message.
                    errors.AppendError(25020, objectPrefix + ": " + ri.CaptionString() + $" Charge Status: '{ri.ChargeStatus}' nicht erlaubt");
                    return false;
                }
                // 7.1.2.4.2 Freigabestatus der Charge prüfen (Produktion)
                if (dispositionsTyp == DispositionsTyp.Prod && !FresigabeStatusAllowedPps(man, ri))
                {
                    // Production uses the separate release-status setting read in
                    // FresigabeStatusAllowedPps.
                    errors.AppendError(25020, objectPrefix + ": " + ri.CaptionString() + $" Charge Status: '{ri.ChargeStatus}' nicht erlaubt");
                    return false;
                }
            }
            // Reached when no entry is open, or every entry passed all checks for the given effect
            // and disposition type.
            return true;
        }
        #endregion
        #region Helper
                
        /// <summary>
        /// Looks up the storage location of the place through its Lagerkennung and returns its
        /// sales-reservation flag, with NULL treated as 0 and so false.
        /// </summary>
        public static bool PlatzIdReservierungVkAllowed(Mandant man, int platzId)
        {
            // The readuncommitted hints let SQL Server read without waiting for locks, so rows of
            // open transactions can be seen.
            string sql= "select isnull(lo.USER_ReservierungVerkauf, 0) " +
                "from ELBELORLagerorte lo with (readuncommitted) " +
                "inner join ELBELORLagerplaetze lp with (readuncommitted) on lp.Mandant = lo.Mandant and lp.Lagerkennung = lo.Lagerkennung " +
                "where lp.Mandant = @Mandant and lp.PlatzId = @platzId";
            // The mandant id and the place id are sent as Dapper parameters, not built into the
            // SQL text.
            return GenericDeviceDapper.ExecuteScalar<bool>(man.MainDevice, sql, new { Mandant = man.Id, platzId }) ;
        }

        /// <summary>
        /// Same lookup as the sales variant, but reads the production-reservation column of the
        /// storage location.
        /// </summary>
        public static bool PlatzIdReservierungPpsAllowed(Mandant man, int platzId)
        {
            string sql = "select isnull(lo.USER_ReservierungPps, 0) " +
                "from ELBELORLagerorte lo with (readuncommitted) " +
                "inner join ELBELORLagerplaetze lp with (readuncommitted) on lp.Mandant = lo.Mandant and lp.Lagerkennung = lo.Lagerkennung " +
                "where lp.Mandant = @Mandant and lp.PlatzId = @platzId";
            // The single scalar result is converted to bool by Dapper; a NULL column value has
            // already been turned into 0 by isnull.
            return GenericDeviceDapper.ExecuteScalar<bool>(man.MainDevice, sql, new { Mandant = man.Id,  platzId });
        }

        /// <summary>
        /// When the variant-id schema check fails, every batch status is accepted; otherwise the
        /// production setting decides via FreigabeStatusAllowed.
        /// </summary>
        public static bool FresigabeStatusAllowedPps(Mandant man, ReservierungInfo resInfo)
        {
            // The schema check runs on the mandant's current connection and transaction each time
            // this method is called.
            if (DataSchemaHelper.AuspraegungIdExists(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction()))
            {
                short statusAllowedValue = ConversionHelper.ToInt16(man.PropertyManager.GetValue(250209307));
                return FreigabeStatusAllowed(statusAllowedValue, resInfo);
            }
            else return true;
        }

        /// <summary>
        /// Sales variant of the same check, reading a different mandant setting key.
        /// </summary>
        public static bool FresigabeStatusAllowedVk(Mandant man, ReservierungInfo resInfo)
        {
            // The same schema gate applies, so without it any status passes for sales as well.
            if (DataSchemaHelper.AuspraegungIdExists(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction()))
            {
                short statusAllowedValue = ConversionHelper.ToInt16(man.PropertyManager.GetValue(250209301));
                return FreigabeStatusAllowed(statusAllowedValue, resInfo);
            }
            else return true;
        }

        /// <summary>
        /// Maps the setting to the set of accepted batch status codes. Values outside 0 to 3 accept
        /// every status. For 0 to 3 the comparison is exact, so a lowercase or null status is
        /// refused.
        /// </summary>
        private static bool FreigabeStatusAllowed(short statusAllowedValue, ReservierungInfo resInfo)
        {           
            // statusAllowedValue:
            // 0 => Freigegeben
            // 1 => Freigegeben + Gesperrt
            // 2 => Freigegeben + Gesperrt + Unrein
            // 3 => Freigegeben + Unrein
            if (statusAllowedValue == 0) return resInfo.ChargeStatus == "F";
            else if (statusAllowedValue == 1) return new string[] { "F", "S" }.Contains(resInfo.ChargeStatus);
            else if (statusAllowedValue == 2) return new string[] { "F", "S", "U" }.Contains(resInfo.ChargeStatus);
            else if (statusAllowedValue == 3) return new string[] { "F", "U" }.Contains(resInfo.ChargeStatus);
            else return true;
        }
        #endregion
    }
}
