/*
 * Keeps reservation data for sales documents, their positions and parts-list elements, and for
 * production orders, their positions and feedback records, by storing it in each object's property
 * bag under fixed string keys. Separate keys hold the entry key, the parameter string, the
 * reservation list and the reservation info list. The reservation list has one slot for entered
 * data and one for loaded data, chosen by the load flag, so a getter only sees what the matching
 * setter with the same flag wrote. Other methods turn a stock position into reservations, check
 * reservation rights, read settings, and rebuild a batch notice in a position's long text or
 * dimension text from stored or freshly loaded reservations.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using static belnetor.Sage100.Integration.Reservierung.Const.Enums;
using belnetor.Sage100.Integration.Reservierung.Data;
using belnetor.Sage100.Integration.Reservierung.Items;
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Security;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Linq;
using FaBeleg = Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg;
using FaBelegPosition = Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition;

namespace belnetor.Sage100.Integration.Reservierung.Helper
{
    public static class ReservierungsFunctions
    {
        /// <summary>
        /// Shared by every call to CreateErfassungsKey. System.Random is not safe for concurrent
        /// use, so each draw goes through ErfassungsKeyRandomLock.
        /// </summary>
        private static readonly Random ErfassungsKeyRandom = new Random();
        private static readonly object ErfassungsKeyRandomLock = new object();
        /// <summary>
        /// Setting identifiers passed to man.PropertyManager.GetValue. The first is read as a
        /// boolean by AenderungsProtokollAktiv. The others are read by the batch-text builders
        /// below as a code list, a header text, a line template and a boolean switch.
        /// </summary>
        private const int REG_AenderungsProtokollAktiv = 250209330;
        private const int RES_Chargentext_AbfKennzeichenList = 250209334;
        private const int RES_ChargentextText = 250209335;
        private const int RES_ChargentextAnzeigen = 250209336;
        private const int RES_ChargentextUndUmbuchung = 250209338;

        /// <summary>
        /// Builds a key of the form client::user::number from the Mandant's current user. Next(1,
        /// 32767) excludes the upper bound, so the number lies in 1..32766. For client PC01, user
        /// Admin and a draw of 417 the key is PC01::Admin::417.
        /// </summary>
        public static string CreateErfassungsKey(Mandant mandant)
        {
            int rVal;
            // Only the draw is locked; reading the client and user names and formatting the string
            // run outside the lock.
            lock (ErfassungsKeyRandomLock)
                rVal = ErfassungsKeyRandom.Next(1, 32767);
            return $"{mandant.Benutzer.GetClientName(mandant)}::{mandant.Benutzer.Name}::{rVal}";
        }

        /// <summary>
        /// Die beiden Varianten müssen die identen Schlüssel verwenden!
        /// </summary>
        /// <param name="beleg"></param>
        /// <returns></returns>
        public static string GetBelegErfassungsKey(Beleg beleg)
        {
            var erfassungsKey = string.Empty;

            // The same literal is used by SetBelegErfassungsKey and by the position, parts-list
            // and production variants, which is what the summary's same-key rule refers to.
            const string belegKey = "belnetorReservierungenErfassungsKey";
            // A missing bag is created on the document as a side effect, so later setters and
            // ExistParameter calls find one. With no stored entry the result is an empty string,
            // not null.
            if (beleg.GarritixProperties == null) beleg.GarritixProperties = new ParameterBag();
            if (beleg.GarritixProperties.ExistParameter(belegKey))
                erfassungsKey = beleg.GarritixProperties.StringValues[belegKey];
            if (!string.IsNullOrWhiteSpace(erfassungsKey)) return erfassungsKey;
            return erfassungsKey;
        }

        /// <summary>
        /// Assigns a fresh key only when none is stored or the stored one is empty or whitespace,
        /// so repeated calls keep the first key. SetBelegErfassungsKey, by contrast, overwrites
        /// unconditionally.
        /// </summary>
        public static void SetBelegErfassungsKeyIfEmpty(Mandant mandant, Beleg beleg)
        {
            var erfassungsKey = GetBelegErfassungsKey(beleg);
            if (!string.IsNullOrWhiteSpace(erfassungsKey)) return;
            erfassungsKey = CreateErfassungsKey(mandant);
            SetBelegErfassungsKey(beleg, erfassungsKey);
        }

        /// <summary>
        /// Overwrites any stored key without checking it. A null, empty or whitespace value makes
        /// SetBelegErfassungsKeyIfEmpty replace it on its next call.
        /// </summary>
        public static void SetBelegErfassungsKey(Beleg beleg, string erfassungsKey)
        {
            const string belegKey = "belnetorReservierungenErfassungsKey";
            if (beleg.GarritixProperties == null) beleg.GarritixProperties = new ParameterBag();
            beleg.GarritixProperties.StringValues[belegKey] = erfassungsKey;
        }

        /// <summary>
        /// Die beiden Varianten müssen die identen Schlüssel verwenden!
        /// </summary>
        /// <param name="pos"></param>
        /// <returns></returns>
        public static string GetBelegPositionErfassungsKey(BelegPosition pos)
        {
            var erfassungsKey = string.Empty;

            const string belegKey = "belnetorReservierungenErfassungsKey";
            // Same lookup as for the document but against the position's own bag, so a position
            // and its document can carry different keys.
            if (pos.GARRITIXProperties == null) pos.GARRITIXProperties = new ParameterBag();
            if (pos.GARRITIXProperties.ExistParameter(belegKey))
                erfassungsKey = pos.GARRITIXProperties.StringValues[belegKey];
            if (!string.IsNullOrWhiteSpace(erfassungsKey)) return erfassungsKey;
            return erfassungsKey;
        }

        /// <summary>
        /// Each call to CreateErfassungsKey draws a new number, so a position gets its own key
        /// rather than inheriting its document's.
        /// </summary>
        public static void SetBelegPositionErfassungsKeyIfEmpty(Mandant mandant, BelegPosition pos)
        {
            var erfassungsKey = GetBelegPositionErfassungsKey(pos);
            if (!string.IsNullOrWhiteSpace(erfassungsKey)) return;
            erfassungsKey = CreateErfassungsKey(mandant);
            SetBelegPositionErfassungsKey(pos, erfassungsKey);
        }

        /// <summary>
        /// Unconditional write to the position's bag; the bag is created first if missing.
        /// </summary>
        public static void SetBelegPositionErfassungsKey(BelegPosition pos, string erfassungsKey)
        {
            const string belegKey = "belnetorReservierungenErfassungsKey";
            if (pos.GARRITIXProperties == null) pos.GARRITIXProperties = new ParameterBag();
            pos.GARRITIXProperties.StringValues[belegKey] = erfassungsKey;
        }

        public static string GetBelegStuecklisteErfassungsKey(BelegStueckliste stck)
        {
            var erfassungsKey = string.Empty;

            const string belegKey = "belnetorReservierungenErfassungsKey";
            // Parts-list elements carry their own key in the same way, with the bag created if
            // missing and an empty string returned when nothing is stored.
            if (stck.GARRITIXProperties == null) stck.GARRITIXProperties = new ParameterBag();
            if (stck.GARRITIXProperties.ExistParameter(belegKey))
                erfassungsKey = stck.GARRITIXProperties.StringValues[belegKey];
            if (!string.IsNullOrWhiteSpace(erfassungsKey)) return erfassungsKey;
            return erfassungsKey;
        }

        /// <summary>
        /// Same fill-if-blank rule as for documents and positions, applied to a single parts-list
        /// element.
        /// </summary>
        public static void SetBelegStuecklisteErfassungsKeyIfEmpty(Mandant mandant, BelegStueckliste stck)
        {
            var erfassungsKey = GetBelegStuecklisteErfassungsKey(stck);
            if (!string.IsNullOrWhiteSpace(erfassungsKey)) return;
            erfassungsKey = CreateErfassungsKey(mandant);
            SetBelegStuecklisteErfassungsKey(stck, erfassungsKey);
        }

        /// <summary>
        /// Unconditional write to the element's bag; the bag is created first if missing.
        /// </summary>
        public static void SetBelegStuecklisteErfassungsKey(BelegStueckliste stck, string erfassungsKey)
        {
            const string belegKey = "belnetorReservierungenErfassungsKey";
            if (stck.GARRITIXProperties == null) stck.GARRITIXProperties = new ParameterBag();
            stck.GARRITIXProperties.StringValues[belegKey] = erfassungsKey;
        }

        /// <summary>
        /// Die beiden Varianten müssen die identen Schlüssel verwenden!
        /// </summary>
        /// <param name="beleg"></param>
        /// <returns></returns>
        public static string GetFaBelegErfassungsKey(FaBeleg beleg)
        {
            // FaBeleg is the production-order Beleg type aliased in the usings, distinct from the
            // sales Beleg, but it uses the same key literal and the same empty-string result.
            var erfassungsKey = string.Empty;

            const string belegKey = "belnetorReservierungenErfassungsKey";
            if (beleg.GarritixProperties == null) beleg.GarritixProperties = new ParameterBag();
            if (beleg.GarritixProperties.ExistParameter(belegKey))
                erfassungsKey = beleg.GarritixProperties.StringValues[belegKey];
            if (!string.IsNullOrWhiteSpace(erfassungsKey)) return erfassungsKey;
            return erfassungsKey;
        }

        /// <summary>
        /// Fill-if-blank for a production order; a whitespace-only key is treated as missing and
        /// replaced.
        /// </summary>
        public static void SetFaBelegErfassungsKeyIfEmpty(Mandant mandant, FaBeleg beleg)
        {
            var erfassungsKey = GetFaBelegErfassungsKey(beleg);
            if (!string.IsNullOrWhiteSpace(erfassungsKey)) return;
            erfassungsKey = CreateErfassungsKey(mandant);
            SetFaBelegErfassungsKey(beleg, erfassungsKey);
        }

        /// <summary>
        /// Unconditional write to the production order's bag.
        /// </summary>
        public static void SetFaBelegErfassungsKey(FaBeleg beleg, string erfassungsKey)
        {
            const string belegKey = "belnetorReservierungenErfassungsKey";
            if (beleg.GarritixProperties == null) beleg.GarritixProperties = new ParameterBag();
            beleg.GarritixProperties.StringValues[belegKey] = erfassungsKey;
        }

        /// <summary>
        /// Die beiden Varianten müssen die identen Schlüssel verwenden!
        /// </summary>
        /// <param name="pos"></param>
        /// <returns></returns>
        public static string GetFaBelegPositionErfassungsKey(FaBelegPosition pos)
        {
            // Production-position variant; a missing bag is created before the lookup.
            var erfassungsKey = string.Empty;

            const string belegKey = "belnetorReservierungenErfassungsKey";
            if (pos.GARRITIXProperties == null) pos.GARRITIXProperties = new ParameterBag();
            if (pos.GARRITIXProperties.ExistParameter(belegKey))
                erfassungsKey = pos.GARRITIXProperties.StringValues[belegKey];
            if (!string.IsNullOrWhiteSpace(erfassungsKey)) return erfassungsKey;
            return erfassungsKey;
        }

        /// <summary>
        /// Each production position gets its own freshly drawn key when it has none.
        /// </summary>
        public static void SetFaBelegPositionErfassungsKeyIfEmpty(Mandant mandant, FaBelegPosition pos)
        {
            var erfassungsKey = GetFaBelegPositionErfassungsKey(pos);
            if (!string.IsNullOrWhiteSpace(erfassungsKey)) return;
            erfassungsKey = CreateErfassungsKey(mandant);
            SetFaBelegPositionErfassungsKey(pos, erfassungsKey);
        }

        /// <summary>
        /// Unconditional write to the production position's bag.
        /// </summary>
        public static void SetFaBelegPositionErfassungsKey(FaBelegPosition pos, string erfassungsKey)
        {
            const string belegKey = "belnetorReservierungenErfassungsKey";
            if (pos.GARRITIXProperties == null) pos.GARRITIXProperties = new ParameterBag();
            pos.GARRITIXProperties.StringValues[belegKey] = erfassungsKey;
        }

        /// <summary>
        /// Die beiden Varianten müssen die identen Schlüssel verwenden!
        /// </summary>
        /// <param name="beleg"></param>
        /// <returns></returns>
        public static string GetBelegErfassungsParameter(Beleg beleg)
        {
            // Unlike the key getters, this returns null rather than an empty string when nothing
            // is stored, so callers can tell "never set" from "set to empty". There is no
            // fill-if-empty variant, and a missing bag is still created.
            string erfassungspar = null;

            const string belegKey = "belnetorReservierungenErfassungsParameter";
            if (beleg.GarritixProperties == null) beleg.GarritixProperties = new ParameterBag();
            if (beleg.GarritixProperties.ExistParameter(belegKey))
                erfassungspar = beleg.GarritixProperties.StringValues[belegKey];
            return erfassungspar;
        }

        /// <summary>
        /// Stores par as given, null included. It uses a key distinct from the entry key, so both
        /// can live in one bag.
        /// </summary>
        public static void SetBelegErfassungsParameter(Beleg beleg, string par)
        {
            const string belegKey = "belnetorReservierungenErfassungsParameter";
            if (beleg.GarritixProperties == null) beleg.GarritixProperties = new ParameterBag();
            beleg.GarritixProperties.StringValues[belegKey] = par;
        }

        /// <summary>
        /// Entry overload that resolves the article first. ArtikelData.Get reads through the main
        /// device's connection and transaction, and a missing article raises OfficeLineException.
        /// The MengenCalculator built from the article is handed to the next overload to fill a
        /// missing quantity.
        /// </summary>
        public static ReservierungenList LagerpositionToReservierungen(Mandant man, LagerPosition lagerpos, string artikel)
        {
            if (man == null) throw new ArgumentNullException(nameof(man));
            if (lagerpos == null) throw new ArgumentNullException(nameof(lagerpos));
            // IsNullOrEmpty means an empty article number is also reported as
            // ArgumentNullException; a whitespace-only one passes on to the lookup.
            if (string.IsNullOrEmpty(artikel)) throw new ArgumentNullException(nameof(artikel));

            var artikelItem = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, artikel, true);
            if (artikelItem == null) throw new OfficeLineException("Artikel '" + artikel + "' nicht vorhanden!");

            return LagerpositionToReservierungen(man, lagerpos, new MengenCalculator(artikelItem));
        }

        /// <summary>
        /// Completes a half-filled quantity pair, because the final overload rejects a position
        /// where exactly one of Menge and MengeBasis is zero.
        /// </summary>
        public static ReservierungenList LagerpositionToReservierungen(Mandant man, LagerPosition lagerpos, MengenCalculator calc)
        {
            if (man == null) throw new ArgumentNullException(nameof(man));
            if (lagerpos == null) throw new ArgumentNullException(nameof(lagerpos));
            if (calc == null) throw new ArgumentNullException(nameof(calc));

            // Fills the missing side from the other with the standard quantity type, and lagerpos
            // itself is modified. Example: Menge 5 and MengeBasis 0 sets MengeBasis to
            // calc.GetMengeBasis(5, Standard, false). If both are zero or both are set, nothing
            // changes.
            if (lagerpos.MengeBasis == 0 && lagerpos.Menge != 0)
                lagerpos.MengeBasis = calc.GetMengeBasis(lagerpos.Menge, ArtikelMengenart.Standard, false);
            else if (lagerpos.Menge == 0 && lagerpos.MengeBasis != 0)
                lagerpos.Menge = calc.GetMenge(lagerpos.MengeBasis, ArtikelMengenart.Standard, false);

            return LagerpositionToReservierungen(man, lagerpos);
        }

        /// <summary>
        /// Final overload: it does no conversion and needs the two quantities already consistent,
        /// else it throws OfficeLineException 25020. Two zeros are accepted and, without batches,
        /// yield one reservation of zero.
        /// </summary>
        public static ReservierungenList LagerpositionToReservierungen(Mandant man, LagerPosition lagerpos)
        {
            if (man == null) throw new ArgumentNullException(nameof(man));
            if (lagerpos == null) throw new ArgumentNullException(nameof(lagerpos));

            if (lagerpos.MengeBasis == 0 && lagerpos.Menge != 0)
                throw new OfficeLineException(25020, "Basismenge der Lagerposition nicht angegeben.");

            if (lagerpos.Menge == 0 && lagerpos.MengeBasis != 0)
                throw new OfficeLineException(25020, "Menge der Lagerposition nicht angegeben.");

            var reservierungen = new ReservierungenList();

            // Template holding the defaults shared by every reservation in the result: positive
            // effect, not deleted, no batch, and zero quantities until filled.
            var resTemplate = new Items.Reservierung(man)
            {
                MengeBasis = 0,
                MengeLager = 0,
                ReservierungWirkung = ReservierungWirkung.Positiv,
                Charge = null,
                IstGeloescht = false
            };

            // The batch branch is taken only if at least one batch has a non-zero quantity, but
            // then every batch in the collection becomes a reservation, zero ones included.
            // Example: batches A with 3 and B with 0 give two entries, A 3/3 and B 0/0.
            if (lagerpos.ChargenCollection != null && lagerpos.ChargenCollection.Any(c => c.Menge != 0))
            {
                lagerpos.ChargenCollection.ForEach(c =>
                {
                    var resClone = resTemplate.Clone(true); // Kopie von der Vorlage, um weitere Felder nicht zu vergessen
                    // The batch quantity is written to both MengeBasis and MengeLager without
                    // going through a calculator, so each batch entry carries one number for both
                    // units.
                    resClone.MengeBasis = c.Menge;
                    resClone.MengeLager = c.Menge;
                    resClone.Charge = c.Charge;
                    reservierungen.Add(resClone);
                });
            }
            else
            {
                // Without usable batches, the template itself rather than a clone becomes the
                // single entry and takes the position's two quantities.
                resTemplate.MengeBasis = lagerpos.MengeBasis;
                resTemplate.MengeLager = lagerpos.Menge;
                reservierungen.Add(resTemplate);
            }

            return reservierungen;
        }

        /// <summary>
        /// Checks one right for the fixed class and method names below against the current user and
        /// client. meldung is empty on success and holds a German message naming the operation on
        /// refusal. A right outside the four handled values is refused with its enum name.
        /// Exceptions from the security layer are logged and rethrown, and no result is returned
        /// then.
        /// </summary>
        public static bool HatBerechtigungReservierung(Mandant man, UserRights userRight, out string meldung)
        {
            // These two strings are passed unchanged to every validate call; changing them changes
            // which privilege entry is checked for all four rights.
            var class_ = "abaReservierungen.Funktionen";
            var method_ = "abaReservierungen.Funktionen.Reservierung";

            try
            {
                bool result;
                string pvtext;
                switch (userRight)
                {
                    case UserRights.Read:
                        pvtext = "Lesen";
                        result = man.Security.ValidateUserPrivilegeRead(class_, method_, man.Benutzer.Name, man.Id);
                        break;
                    case UserRights.Update:
                        pvtext = "Ändern";
                        result = man.Security.ValidateUserPrivilegeUpdate(class_, method_, man.Benutzer.Name, man.Id);
                        break;
                    case UserRights.Insert:
                        pvtext = "Einfügen";
                        result = man.Security.ValidateUserPrivilegeInsert(class_, method_, man.Benutzer.Name, man.Id);
                        break;
                    case UserRights.Delete:
                        pvtext = "Löschen";
                        result = man.Security.ValidateUserPrivilegeDelete(class_, method_, man.Benutzer.Name, man.Id);
                        break;
                    default:
                        pvtext = userRight.ToString();
                        result = false;
                        break;
                }

                // The refusal text names the operation with the German label chosen in the switch,
                // or with the enum name for an unhandled right.
                if (!result)
                {
                    meldung = $"Sie haben für die Operation '{pvtext}' für '{"Reservierung"}' keine Berechtigung.";
                    return false;
                }

                meldung = string.Empty;
                return true;
            }
            catch (Exception ex)
            {
                TraceLog.Logger.Error(ex.Message);
                throw;
            }
        }

        /// <summary>
        /// Reads the change-log setting as a boolean through ConversionHelper.ToBoolean. A lookup
        /// or conversion failure is logged and rethrown rather than treated as false.
        /// </summary>
        public static bool AenderungsProtokollAktiv(Mandant man)
        {
            try
            {
                var 
                    result = ConversionHelper.ToBoolean(man.PropertyManager.GetValue(REG_AenderungsProtokollAktiv));
                return result;
            }
            catch (Exception ex)
            {
                TraceLog.Logger.Error(ex.Message);
                throw;
            }
        }

        /// <summary>
        /// Gibt es Reservierungen am Beleg?
        /// </summary>
        /// <param name="belPos"></param>
        /// <param name="load">true ... Reservierungen von 'Laden', false ... Reservierungen von 'Erfassen'</param>
        /// <returns></returns>
        public static bool HatReservierungenAbf(BelegPosition belPos, bool load)
        {
            // The load flag picks one of two separate slots, loaded or entered, so both lists can
            // exist on one position at the same time.
            var loadParName = "belnetorReservierungen";
            if (load) loadParName = "belnetorReservierungenLoaded";
            // GARRITIXProperties is not null-checked here, unlike for Rueckmeldung, so the position
            // must already have its bag.
            if (belPos.GARRITIXProperties.ExistParameter(loadParName))
            {
                // Any() decides the result, so a stored empty list counts as no reservations, such
                // as one left by SetReservierungenAbf with null or by ClearReservierungen.
                var reservierungen = GetReservierungenAbf(belPos, load);
                return reservierungen.Any();
            }

            return false;
        }

        /// <summary>
        /// Gibt es Reservierungen am Beleg?
        /// </summary>
        /// <param name="stck"></param>
        /// <param name="load">true ... Reservierungen von 'Laden', false ... Reservierungen von 'Erfassen'</param>
        /// <returns></returns>
        public static bool HatReservierungenAbf(BelegStueckliste stck, bool load)
        {
            var loadParName = "belnetorReservierungen";
            if (load) loadParName = "belnetorReservierungenLoaded";
            // Same two-slot test on a parts-list element's bag, which is dereferenced directly.
            if (stck.GARRITIXProperties.ExistParameter(loadParName))
            {
                var reservierungen = GetReservierungenAbf(stck, load);
                return reservierungen.Any();
            }

            return false;
        }

        /// <summary>
        /// Gibt es Reservierungen am Beleg?
        /// </summary>
        /// <param name="belPos"></param>
        /// <param name="load">true ... Reservierungen von 'Laden', false ... Reservierungen von 'Erfassen'</param>
        /// <returns></returns>
        public static bool HatReservierungenPps(FaBelegPosition belPos, bool load = false)
        {
            // load defaults to false, so callers that omit it test the entered slot of the
            // production position.
            var loadParName = "belnetorReservierungen";
            if (load) loadParName = "belnetorReservierungenLoaded";
            if (belPos.GARRITIXProperties.ExistParameter(loadParName))
            {
                var reservierungen = GetReservierungenPps(belPos, load);
                return reservierungen.Any();
            }

            return false;
        }

        /// <summary>
        /// Gibt es Reservierungen am Fertigungsbeleg?
        /// </summary>
        /// <param name="rm"></param>
        /// <param name="load">true ... Reservierungen von 'Laden', false ... Reservierungen von 'Erfassen'</param>
        /// <returns></returns>
        public static bool HatReservierungenPps(this Rueckmeldung rm, bool load = false)
        {
            // Extension method on Rueckmeldung. It creates the bag when missing, so on a fresh
            // feedback record it returns false.
            if (rm.GarritixProperties == null) rm.GarritixProperties = new ParameterBag();
            var loadParName = "belnetorReservierungen";
            if (load) loadParName = "belnetorReservierungenLoaded";
            if (rm.GarritixProperties.ExistParameter(loadParName))
            {
                var reservierungen = GetReservierungenPps(rm, load);
                return reservierungen.Any();
            }

            return false;
        }

        /// <summary>
        /// Gibt die Reservierungen am Beleg zurück (oder null).
        /// </summary>
        /// <param name="belPos"></param>
        /// <param name="load">true ... Reservierungen von 'Laden', false ... Reservierungen von 'Erfassen'</param>
        /// <returns></returns>
        public static ReservierungenList GetReservierungenAbf(BelegPosition belPos, bool load = false)
        {
            var loadParName = "belnetorReservierungen";
            if (load) loadParName = "belnetorReservierungenLoaded";
            // The as cast yields null both when the key is absent and when the slot holds another
            // type. A stored empty list comes back as an empty list, which the text builders treat
            // as data and so skip their fallback load.
            if (belPos.GARRITIXProperties.ExistParameter(loadParName))
            {
                return belPos.GARRITIXProperties.ObjectValues[loadParName] as ReservierungenList;
            }

            return null;
        }

        /// <summary>
        /// Gibt die Reservierungen am Beleg zurück (oder null).
        /// </summary>
        /// <param name="stck"></param>
        /// <param name="load">true ... Reservierungen von 'Laden', false ... Reservierungen von 'Erfassen'</param>
        /// <returns></returns>
        public static ReservierungenList GetReservierungenAbf(BelegStueckliste stck, bool load = false)
        {
            var loadParName = "belnetorReservierungen";
            if (load) loadParName = "belnetorReservierungenLoaded";
            // GetChargenInfotextAbfStueck reads only this slot, with load false, and has no
            // fallback when it returns null.
            if (stck.GARRITIXProperties.ExistParameter(loadParName))
            {
                return stck.GARRITIXProperties.ObjectValues[loadParName] as ReservierungenList;
            }

            return null;
        }

        public static void SetReservierungenAbf(BelegPosition belPos, ReservierungenList reservierungen, bool load)
        {
            var loadParName = "belnetorReservierungen";
            if (load) loadParName = "belnetorReservierungenLoaded";
            // A null list is stored as an empty one, so a following Get returns an empty list
            // rather than null.
            if (reservierungen == null) reservierungen = new ReservierungenList();
            belPos.GARRITIXProperties.ObjectValues[loadParName] = reservierungen;
        }

        public static void SetReservierungenAbf(BelegStueckliste stck, ReservierungenList reservierungen, bool load)
        {
            var loadParName = "belnetorReservierungen";
            if (load) loadParName = "belnetorReservierungenLoaded";
            // Same null-to-empty rule for a parts-list element.
            if (reservierungen == null) reservierungen = new ReservierungenList();
            stck.GARRITIXProperties.ObjectValues[loadParName] = reservierungen;
        }

        public static void ResetReservierungenAbf(BelegPosition belPos, bool load)
        {
            // Removes the slot so a later Get returns null again and the text builders fall back
            // to loading.
            var loadParName = "belnetorReservierungen";
            if (load) loadParName = "belnetorReservierungenLoaded";
            if (belPos.GARRITIXProperties.ExistParameter(loadParName)) belPos.GARRITIXProperties.RemoveParameter(loadParName);
            // Only a position with its own parts list cascades; the collection overload then walks
            // every element and its nested lists.
            if (belPos.Stuecklistentyp == Stuecklistentyp.Eigenstueckliste)
                ResetReservierungenAbf(belPos.Stueckliste, load);
        }

        /// <summary>
        /// Removes the slot from this element only. Nested parts lists are reached through the
        /// collection overload, not from here.
        /// </summary>
        public static void ResetReservierungenAbf(BelegStueckliste stck, bool load)
        {
            var loadParName = "belnetorReservierungen";
            if (load) loadParName = "belnetorReservierungenLoaded";
            if (stck.GARRITIXProperties.ExistParameter(loadParName)) stck.GARRITIXProperties.RemoveParameter(loadParName);
        }

        public static void ResetReservierungenAbf(BelegStuecklisteCollection stckn, bool load)
        {
            // A null collection ends this branch of the walk, which also covers leaf elements
            // whose Stuecklisten is null.
            if (stckn == null) return;
            var loadParName = "belnetorReservierungen";
            if (load) loadParName = "belnetorReservierungenLoaded";
            foreach (var stck in stckn)
            {
                // Depth first: the nested lists of an Eigenstueckliste element are cleared before
                // the element's own slot.
                if (stck.Stuecklistentyp == Stuecklistentyp.Eigenstueckliste)
                    ResetReservierungenAbf(stck.Stuecklisten, load);
                if (stck.GARRITIXProperties.ExistParameter(loadParName)) stck.GARRITIXProperties.RemoveParameter(loadParName);
            }
        }

        public static ReservierungenList GetReservierungenPps(FaBelegPosition belPos, bool load = false)
        {
            // Production-position counterpart of GetReservierungenAbf: null when the slot is
            // absent or holds another type.
            var loadParName = "belnetorReservierungen";
            if (load) loadParName = "belnetorReservierungenLoaded";
            if (belPos.GARRITIXProperties.ExistParameter(loadParName))
            {
                return belPos.GARRITIXProperties.ObjectValues[loadParName] as ReservierungenList;
            }

            return null;
        }

        public static ReservierungenList GetReservierungenPps(this Rueckmeldung rm, bool load = false)
        {
            // Extension form for feedback records. Because the bag is created when missing, only
            // the absence of the slot yields null.
            if (rm.GarritixProperties == null) rm.GarritixProperties = new ParameterBag();
            var loadParName = "belnetorReservierungen";
            if (load) loadParName = "belnetorReservierungenLoaded";
            if (rm.GarritixProperties.ExistParameter(loadParName))
            {
                return rm.GarritixProperties.ObjectValues[loadParName] as ReservierungenList;
            }

            return null;
        }

        public static void SetReservierungenPps(FaBelegPosition belPos, ReservierungenList reservierungen, bool load = false)
        {
            var loadParName = "belnetorReservierungen";
            if (load) loadParName = "belnetorReservierungenLoaded";
            // Null becomes an empty list, so the slot exists afterwards and HatReservierungenPps
            // returns false without a later Get returning null.
            if (reservierungen == null) reservierungen = new ReservierungenList();
            belPos.GARRITIXProperties.ObjectValues[loadParName] = reservierungen;
        }

        public static void SetReservierungenPps(this Rueckmeldung rm, ReservierungenList reservierungen, bool load = false)
        {
            if (rm.GarritixProperties == null) rm.GarritixProperties = new ParameterBag();
            var loadParName = "belnetorReservierungen";
            if (load) loadParName = "belnetorReservierungenLoaded";
            // Same null-to-empty rule for feedback records, after a missing bag has been created.
            if (reservierungen == null) reservierungen = new ReservierungenList();
            rm.GarritixProperties.ObjectValues[loadParName] = reservierungen;
        }

        public static void ResetReservierungenPps(FaBelegPosition belPos, bool load)
        {
            var loadParName = "belnetorReservierungen";
            if (load) loadParName = "belnetorReservierungenLoaded";
            // Removing the slot lets GetReservierungenPps return null, which lets
            // SetChargenInfotextPps reload through its data manager.
            if (belPos.GARRITIXProperties.ExistParameter(loadParName)) belPos.GARRITIXProperties.RemoveParameter(loadParName);
        }

        public static void ResetReservierungenPps(Rueckmeldung rm, bool load)
        {
            // The bag is created even when there is nothing to remove, so the record has one
            // afterwards.
            if (rm.GarritixProperties == null) rm.GarritixProperties = new ParameterBag();
            var loadParName = "belnetorReservierungen";
            if (load) loadParName = "belnetorReservierungenLoaded";
            if (rm.GarritixProperties.ExistParameter(loadParName)) rm.GarritixProperties.RemoveParameter(loadParName);
        }

        /// <summary>
        /// Initial leere Liste auf bereits bestehende Reservierungsinfo am Beleg setzen.
        /// </summary>
        /// <param name="belPos"></param>
        public static void ClearReservierungen(BelegPosition belPos)
        {
            // Only an existing entered slot is replaced; absent slots stay absent and the loaded
            // slot is untouched. An empty list in place makes Get return a list, so the text
            // builders do not fall back to loading.
            if (belPos.GARRITIXProperties.ExistParameter("belnetorReservierungen"))
                belPos.GARRITIXProperties.ObjectValues["belnetorReservierungen"] = new ReservierungenList();
            // Recurses into the parts list only for positions whose Stuecklistentyp is
            // Eigenstueckliste.
            if (belPos.Stuecklistentyp == Stuecklistentyp.Eigenstueckliste) ClearReservierungen(belPos.Stueckliste);
        }

        /// <summary>
        /// Initial leere Liste auf bereits bestehende Reservierungsinfo am Beleg setzen.
        /// </summary>
        /// <param name="stckn"></param>
        public static void ClearReservierungen(BelegStuecklisteCollection stckn)
        {
            if (stckn == null) return;
            foreach (var stck in stckn)
            {
                // Nested lists are cleared before the element's own slot, mirroring the reset
                // walk.
                if (stck.Stuecklistentyp == Stuecklistentyp.Eigenstueckliste) ClearReservierungen(stck.Stuecklisten);
                if (stck.GARRITIXProperties.ExistParameter("belnetorReservierungen"))
                    stck.GARRITIXProperties.ObjectValues["belnetorReservierungen"] = new ReservierungenList();
            }
        }

        public static ReservierungenInfoList GetReservierungenInfoAbf(BelegPosition belPos)
        {
            // Info lists use a third key that does not depend on any load flag.
            var loadParName = "belnetorReservierungenInfoList";
            if (belPos.GARRITIXProperties.ExistParameter(loadParName))
            {
                return belPos.GARRITIXProperties.ObjectValues[loadParName] as ReservierungenInfoList;
            }

            return null;
        }

        public static ReservierungenInfoList GetReservierungenInfoAbf(BelegStueckliste stueck)
        {
            var loadParName = "belnetorReservierungenInfoList";
            if (stueck.GARRITIXProperties.ExistParameter(loadParName))
            {
                return stueck.GARRITIXProperties.ObjectValues[loadParName] as ReservierungenInfoList;
            }

            return null;
        }

        public static ReservierungenInfoList GetReservierungenInfoPps(FaBelegPosition belPos)
        {
            var loadParName = "belnetorReservierungenInfoList";
            if (belPos.GARRITIXProperties.ExistParameter(loadParName))
            {
                return belPos.GARRITIXProperties.ObjectValues[loadParName] as ReservierungenInfoList;
            }

            return null;
        }

        public static void SetReservierungenInfoAbf(BelegPosition belPos, ReservierungenInfoList resInfo)
        {
            // Stores resInfo as given. Unlike SetReservierungenAbf, null is kept as null, so a
            // later Get returns null and SetChargenInfotextAbf loads fresh info.
            belPos.GARRITIXProperties.ObjectValues["belnetorReservierungenInfoList"] = resInfo;
        }

        public static void SetReservierungenInfoAbf(BelegStueckliste stueck, ReservierungenInfoList resInfo)
        {
            // Same as for positions: null is stored unchanged.
            stueck.GARRITIXProperties.ObjectValues["belnetorReservierungenInfoList"] = resInfo;
        }

        public static void SetReservierungenInfoPps(FaBelegPosition belPos, ReservierungenInfoList resInfo)
        {
            // Production counterpart; null stays null, so SetChargenInfotextPps loads through
            // ReservierungInfoDataPps next time.
            belPos.GARRITIXProperties.ObjectValues["belnetorReservierungenInfoList"] = resInfo;
        }

        public static void ResetReservierungenInfoAbf(BelegPosition belPos)
        {
            var loadParName = "belnetorReservierungenInfoList";
            // Clears only the position's own info; its parts list is not touched here.
            if (belPos.GARRITIXProperties.ExistParameter(loadParName)) belPos.GARRITIXProperties.RemoveParameter(loadParName);
        }

        public static void ResetReservierungenInfoAbf(BelegStuecklisteCollection stckn)
        {
            if (stckn == null) return;
            foreach (var stck in stckn)
            {
                // At this level only Eigenstueckliste elements are reset, and the element overload
                // then descends into their children; other top-level elements keep their info.
                if (stck.Stuecklistentyp == Stuecklistentyp.Eigenstueckliste) ResetReservierungenInfoAbf(stck);
            }
        }

        /// <summary>
        /// Clears this element, then descends into each of its child elements.
        /// </summary>
        public static void ResetReservierungenInfoAbf(BelegStueckliste stueck)
        {
            if (stueck == null) return;
            var loadParName = "belnetorReservierungenInfoList";
            if (stueck.GARRITIXProperties.ExistParameter(loadParName)) stueck.GARRITIXProperties.RemoveParameter(loadParName);
            if (stueck.Stuecklistentyp == Stuecklistentyp.Eigenstueckliste)
            {
                foreach (var i in stueck.Stuecklisten)
                {
                    ResetReservierungenInfoAbf(i);
                }
            }
        }

        public static void ResetReservierungenInfoPps(FaBelegPosition belPos)
        {
            var loadParName = "belnetorReservierungenInfoList";
            if (belPos.GARRITIXProperties.ExistParameter(loadParName)) belPos.GARRITIXProperties.RemoveParameter(loadParName);
        }

        /// <summary>
        /// Rebuilds the batch notice at the end of a sales position's long text. It removes any
        /// earlier notice starting at the header text, then appends the header and one line per
        /// reservation with quantity above zero. A notice is written only for document codes listed
        /// in the setting, and only when a line template is configured. Because stripping and
        /// appending use the same header, repeated calls replace the notice instead of stacking it.
        /// </summary>
        public static void SetChargenInfotextAbf(Mandant man, BelegPosition pos, bool useReservierungInfo)
        {
            try
            {
                var langtextIsRichtext = false;
                // A rich-text long text is flattened to plain text before any setting is checked,
                // so Langtext is replaced by the plain conversion even when the method returns
                // early below.
                if (pos.LangtextIstRichtext || !string.IsNullOrWhiteSpace(pos.LangtextRtf))
                {
                    langtextIsRichtext = true;
                    TraceLog.Logger.Warning("Langtext ist als Richtext/Html formatiert. Chargentext kann nur als Plaintext geändert werden.");
                    pos.Langtext = ConversionHelper.RtfToPlainText(pos.LangtextRtf);
                }
                //Einstellung nur für diese Kennzeichen überschreiben (; sind erlaubte Trennzeichen)
                var belKennes = ConversionHelper.ToString(man.PropertyManager.GetValue(RES_Chargentext_AbfKennzeichenList));
                // No configured codes means no notice for any document.
                if (string.IsNullOrWhiteSpace(belKennes)) return;
                // Contains with a comparison type is a case-insensitive substring search on the
                // whole setting string; the separators are not split out.
                if (!belKennes.Contains(pos.Parent.Kennzeichen, StringComparison.InvariantCultureIgnoreCase)) return;
                //Wenn Chargentext aus, nichts zu tun
                var chargentextAnzeigen = ConversionHelper.ToString(man.PropertyManager.GetValue(
                    RES_ChargentextAnzeigen));
                // The line template holds placeholders such as [Charge], [Menge], [Lager] and the
                // date fields, which GetAnzeigeChargeFormatted fills; without a template no notice
                // is produced.
                if (string.IsNullOrWhiteSpace(chargentextAnzeigen)) return;
                var anzeigeChargenText = ConversionHelper.ToString(man.PropertyManager.GetValue(
                    RES_ChargentextText));
                // This header is written above the batch lines and is also the text searched for
                // when stripping. A blank setting falls back to "Charge: ".
                if (string.IsNullOrWhiteSpace(anzeigeChargenText)) anzeigeChargenText = "Charge: ";
                //Stuecklistenkennzeichen ergänzen!
                if (pos.Stuecklistentyp != Stuecklistentyp.Eigenstueckliste)
                {
                    // CustomReplace takes the new text first and the placeholder second throughout
                    // this class. Here both article placeholders in the header are replaced by
                    // nothing for positions without their own parts list.
                    anzeigeChargenText = anzeigeChargenText.CustomReplace(string.Empty, "article: ");
                    anzeigeChargenText = anzeigeChargenText.CustomReplace(string.Empty, "Artikel: ");
                }

                // *** Chargenhinweis im Langtext löschen ***
                //Langtext bis Chargenhinweis
                if (!string.IsNullOrWhiteSpace(pos.Langtext) && !string.IsNullOrWhiteSpace(anzeigeChargenText))
                {
                    //mit Zeilenumbruch
                    var chargentextIndex = pos.Langtext.IndexOf(Environment.NewLine + anzeigeChargenText, StringComparison.InvariantCultureIgnoreCase);
                    // Searching with the newline first also cuts the separator added by the append
                    // step. If the header is at the very start of the text, only the bare search
                    // finds it.
                    if (chargentextIndex < 0)
                    {
                        //oder ohne
                        chargentextIndex = pos.Langtext.IndexOf(anzeigeChargenText, StringComparison.InvariantCultureIgnoreCase);
                    }
                    if (chargentextIndex >= 0)
                    {
                        // Everything from the header on is dropped, including any text typed after
                        // it. Example: "Hinweis", NewLine, "Charge: ", NewLine, "A1 5" with header
                        // "Charge: " is cut back to "Hinweis".
                        pos.Langtext = pos.Langtext.Substring(0, chargentextIndex);
                        //Sicherheitshalber noch Text 'Charge: ' am Ende entfernen
                        chargentextIndex = pos.Langtext.IndexOf("Charge:", StringComparison.InvariantCultureIgnoreCase);
                        // This second cut uses the fixed word "Charge:" whatever header is
                        // configured, and applies at its first occurrence in the remaining text.
                        if (chargentextIndex >= 0)
                        {
                            pos.Langtext = pos.Langtext.Substring(0, chargentextIndex);
                        }
                        if (langtextIsRichtext)
                        {
                            // RTF is regenerated from the trimmed plain text, and HTML cleared,
                            // only for a long text that was rich text on entry, using the same
                            // arguments as the append step.
                            pos.LangtextRtf = ConversionHelper.PlainTextToRtf(pos.Langtext, null, 8);
                            pos.LangtextHtml = null;
                        }
                    }
                }

                string chargenText;
                // A normal position gets one block for its own article. A position with its own
                // parts list gets one block per element, built only from data already stored on
                // the elements.
                if (pos.Stuecklistentyp != Stuecklistentyp.Eigenstueckliste)
                {
                    if (useReservierungInfo)
                    {
                        //vorhandene
                        var reservierungInfo = GetReservierungenInfoAbf(pos);
                        //oder daten-manager
                        var reservierungDaten = reservierungInfo ?? ReservierungInfoDataAbf.Get(man, pos, false);
                        // The ?? means info is loaded only when none is stored; a stored empty
                        // list suppresses the load and yields an empty text.
                        chargenText = GetAnzeigeChargenFormatted(man, pos.Artikelnummer, pos.AuspraegungsHandle, false, chargentextAnzeigen, reservierungDaten);
                    }
                    else
                    {
                        //vorhandene
                        var reservierungen = GetReservierungenAbf(pos, false);
                        //oder daten-manager
                        var reservierungDaten = reservierungen ?? ReservierungDataAbf.GetAbf(man, pos);
                        // The entered slot (load false) is used here, not the loaded one, with
                        // ReservierungDataAbf.GetAbf as the fallback.
                        chargenText = GetAnzeigeChargenFormatted(man, pos.Artikelnummer, pos.AuspraegungsHandle, false, chargentextAnzeigen, reservierungDaten);
                    }
                }
                else
                {
                    var anzeigeChargenTextStueck = string.Empty;
                    foreach (var stueck in pos.Stueckliste)
                    {
                        // Each element's non-blank text is joined to the others with a single
                        // newline.
                        var chargenTextStueck = GetChargenInfotextAbfStueck(man, pos, stueck, useReservierungInfo, belKennes, chargentextAnzeigen, anzeigeChargenText);
                        if (!string.IsNullOrWhiteSpace(chargenTextStueck))
                        {
                            if (!string.IsNullOrWhiteSpace(anzeigeChargenTextStueck)) anzeigeChargenTextStueck += Environment.NewLine;
                            anzeigeChargenTextStueck += chargenTextStueck;
                        }
                    }
                    chargenText = anzeigeChargenTextStueck;
                }


                // Appends only when there is at least one batch line, so a position without
                // reservations ends up with its old notice removed. Example: "Hinweis", header
                // "Charge: " and line "A1 5" give "Hinweis", NewLine, "Charge: ", NewLine, "A1 5",
                // which the stripping step finds again next time.
                if (!string.IsNullOrWhiteSpace(chargenText))
                {
                    //nach vorhandenem Text Zeilenumbruch ergänzen
                    if (!string.IsNullOrWhiteSpace(pos.Langtext)) pos.Langtext = pos.Langtext + Environment.NewLine;
                    pos.Langtext = pos.Langtext + anzeigeChargenText + Environment.NewLine + chargenText;
                    if (langtextIsRichtext)
                    {
                        pos.LangtextRtf = ConversionHelper.PlainTextToRtf(pos.Langtext, null, 8);
                        pos.LangtextHtml = null;
                    }
                }
            }
            catch (Exception ex)
            {
                // Logged and rethrown with the original stack trace. The position's texts may
                // already have been changed when this happens.
                TraceLog.Logger.Error(ex.Message);
                throw;
            }
        }

        /// <summary>
        /// Recursive worker for parts-list positions. An Eigenstueckliste element contributes its
        /// children's texts, and any other element contributes the formatted lines of its own
        /// stored reservations or info. Each child text is prefixed with a newline, so a nested
        /// result begins with a line break. It reads only stored data and never loads.
        /// </summary>
        private static string GetChargenInfotextAbfStueck(Mandant man, BelegPosition pos, BelegStueckliste stueck, bool useReservierungInfo, string kennz, string anzeigeCharge, string chargenText)
        {
            var anzeigeChargenText = string.Empty;
            if (stueck.Stuecklistentyp == Stuecklistentyp.Eigenstueckliste)
            {
                foreach (var i in stueck.Stuecklisten)
                {
                    var anzeigeChargenTextStueck = GetChargenInfotextAbfStueck(man, pos, i, useReservierungInfo, kennz, anzeigeCharge, chargenText);
                    if (!string.IsNullOrWhiteSpace(anzeigeChargenTextStueck)) anzeigeChargenText = anzeigeChargenText + Environment.NewLine + anzeigeChargenTextStueck;
                }
            }
            else
            {
                if (useReservierungInfo)
                {
                    //vorhandene
                    var reservierungInfo = GetReservierungenInfoAbf(stueck);
                    // istStueckliste true makes each line start with the element's article number
                    // through the [StuecklistenElement] placeholder.
                    var anzeigeChargenTextStueck = GetAnzeigeChargenFormatted(man, stueck.Artikelnummer, stueck.AuspraegungsHandle, true, anzeigeCharge, reservierungInfo);
                    if (!string.IsNullOrWhiteSpace(anzeigeChargenTextStueck))
                    {
                        anzeigeChargenText = anzeigeChargenText + anzeigeChargenTextStueck;
                    }
                }
                else
                {
                    //vorhandene
                    var reservierungen = GetReservierungenAbf(stueck, false);
                    var anzeigeChargenTextStueck = GetAnzeigeChargenFormatted(man, stueck.Artikelnummer, stueck.AuspraegungsHandle, true, anzeigeCharge, reservierungen);
                    if (!string.IsNullOrWhiteSpace(anzeigeChargenTextStueck))
                    {
                        anzeigeChargenText = anzeigeChargenText + anzeigeChargenTextStueck;
                    }
                }
            }
            return anzeigeChargenText;
        }

        /// <summary>
        /// Production counterpart that writes into Dimensionstext. It applies only to positions
        /// with resource type MA and only when the switch setting is on. Unlike the sales version,
        /// it has no code list and no rich-text handling, and it strips the article placeholders
        /// from the header in every case.
        /// </summary>
        public static void SetChargenInfotextPps(Mandant man, FaBeleg faBeleg, FaBelegPosition pos, bool useReservierungInfo = false)
        {
            try
            {
                // The comparison is exact and case-sensitive.
                if (pos.RessourceTyp != "MA") return;
                // This switch is read as a boolean. The code list used for sales documents is not
                // consulted.
                var chargentextUndUmbuchung = ConversionHelper.ToBoolean(man.PropertyManager.GetValue(RES_ChargentextUndUmbuchung));
                if (!chargentextUndUmbuchung) return;
                //Wenn Chargentext aus, nichts zu tun
                var chargentextAnzeigen = ConversionHelper.ToString(man.PropertyManager.GetValue(RES_ChargentextAnzeigen));
                if (string.IsNullOrWhiteSpace(chargentextAnzeigen)) return;
                var anzeigeChargenText = ConversionHelper.ToString(man.PropertyManager.GetValue(RES_ChargentextText));
                if (string.IsNullOrWhiteSpace(anzeigeChargenText)) anzeigeChargenText = "Charge: ";
                //Stuecklistenkennzeichen ergänzen!
                anzeigeChargenText = anzeigeChargenText.CustomReplace(string.Empty, "article: ");
                anzeigeChargenText = anzeigeChargenText.CustomReplace(string.Empty, "Artikel: ");

                // *** Chargenhinweis im Dimensionstext löschen ***
                //Dimensionstext bis Chargenhinweis
                if (!string.IsNullOrWhiteSpace(pos.Dimensionstext) && !string.IsNullOrWhiteSpace(anzeigeChargenText))
                {
                    //mit Zeilenumbruch
                    var chargentextIndex = pos.Dimensionstext.IndexOf(Environment.NewLine + anzeigeChargenText, StringComparison.InvariantCultureIgnoreCase);
                    // Same two-step strip as in SetChargenInfotextAbf, applied to Dimensionstext:
                    // first with the leading newline, then bare, then at the first "Charge:".
                    if (chargentextIndex < 0)
                    {
                        //oder ohne
                        chargentextIndex = pos.Dimensionstext.IndexOf(anzeigeChargenText, StringComparison.InvariantCultureIgnoreCase);
                    }
                    if (chargentextIndex >= 0)
                    {
                        pos.Dimensionstext = pos.Dimensionstext.Substring(0, chargentextIndex);
                        //Sicherheitshalber noch Text 'Charge: ' am Ende entfernen
                        chargentextIndex = pos.Dimensionstext.IndexOf("Charge:", StringComparison.InvariantCultureIgnoreCase);
                        if (chargentextIndex >= 0)
                        {
                            pos.Dimensionstext = pos.Dimensionstext.Substring(0, chargentextIndex);
                        }
                    }
                }

                string chargenText;
                if (useReservierungInfo)
                {
                    //vorhandene
                    var reservierungInfo = GetReservierungenInfoPps(pos);
                    //oder daten-manager
                    var reservierungDaten = reservierungInfo ?? ReservierungInfoDataPps.Get(man, faBeleg, pos);
                    // RessourceNummer serves as the article number, which
                    // GetAnzeigeChargeFormatted uses for the batch lookup behind the date
                    // placeholders.
                    chargenText = GetAnzeigeChargenFormatted(man, pos.RessourceNummer, pos.AuspraegungsHandle, false, chargentextAnzeigen, reservierungDaten);
                }
                else
                {
                    //vorhandene
                    var reservierungen = GetReservierungenPps(pos, false);
                    //oder daten-manager
                    var reservierungDaten = reservierungen ?? ReservierungDataPpsFa.Get(man, pos);
                    // ReservierungDataPpsFa loads only when no list is stored in the entered slot;
                    // a stored empty list yields no lines.
                    chargenText = GetAnzeigeChargenFormatted(man, pos.RessourceNummer, pos.AuspraegungsHandle, false, chargentextAnzeigen, reservierungDaten);
                }

                // Appended in the same header, newline, lines shape, so the next call strips it
                // again.
                if (!string.IsNullOrWhiteSpace(chargenText))
                {
                    //nach vorhandenem Text Zeilenumbruch ergänzen
                    if (!string.IsNullOrWhiteSpace(pos.Dimensionstext)) pos.Dimensionstext = pos.Dimensionstext + Environment.NewLine;
                    pos.Dimensionstext = pos.Dimensionstext + anzeigeChargenText + Environment.NewLine + chargenText;
                }
            }
            catch (Exception ex)
            {
                TraceLog.Logger.Error(ex.Message);
                throw;
            }
        }

        /// <summary>
        /// Info-list variant: one line for each entry with Reserve above zero, using the entry's
        /// batch, reserved quantity and place. Null or empty input gives an empty string.
        /// </summary>
        private static string GetAnzeigeChargenFormatted(Mandant man, string artikelnummer, int auspraegungId, bool istStueckliste, string anzeigeCharge, ReservierungenInfoList resList)
        {
            try
            {
                if (resList == null || !resList.Any()) return string.Empty;
                var chargenTextRueckmeldung = string.Empty;
                //chargenhinweis im stuecklistenelement abändern?
                if (istStueckliste) anzeigeCharge = anzeigeCharge.CustomReplace(artikelnummer + ": ", "[StuecklistenElement]");
                else anzeigeCharge = anzeigeCharge.CustomReplace("", "[StuecklistenElement]");
                foreach (var res in resList.Where(r => r.Reserve > 0))
                {
                    var anzeigeText = GetAnzeigeChargeFormatted(man, artikelnummer, auspraegungId, anzeigeCharge,
                        res.Charge, res.Reserve, res.PlatzID);
                    if (!string.IsNullOrWhiteSpace(anzeigeText))
                    {
                        // Lines are joined with newlines and no trailing separator; lines that
                        // come back blank are skipped.
                        if (!string.IsNullOrWhiteSpace(chargenTextRueckmeldung)) chargenTextRueckmeldung += Environment.NewLine;
                        chargenTextRueckmeldung += anzeigeText;
                    }
                }
                return chargenTextRueckmeldung;
            }
            catch (Exception ex)
            {
                TraceLog.Logger.Error(ex.Message);
                throw;
            }
        }

        /// <summary>
        /// Reservation-list variant. It filters on MengeBasis above zero and a non-blank batch but
        /// prints MengeLager, showing a missing value as 0. A missing PlatzID becomes 0 for the
        /// storage lookup.
        /// </summary>
        private static string GetAnzeigeChargenFormatted(Mandant man, string artikelnummer, int auspraegungId, bool istStueckliste, string anzeigeCharge, ReservierungenList resList)
        {
            try
            {
                if (resList == null || !resList.Any()) return string.Empty;
                var chargenTextRueckmeldung = string.Empty;
                //chargenhinweis im stuecklistenelement abändern?
                if (istStueckliste) anzeigeCharge = anzeigeCharge.CustomReplace(artikelnummer + ": ", "[StuecklistenElement]");
                else anzeigeCharge = anzeigeCharge.CustomReplace("", "[StuecklistenElement]");
                foreach (var res in resList.Where(r => r.MengeBasis > 0 && !string.IsNullOrWhiteSpace(r.Charge)))
                {
                    var anzeigeText = GetAnzeigeChargeFormatted(man, artikelnummer, auspraegungId, anzeigeCharge,
                        res.Charge, res.MengeLager.GetValueOrDefault(), res.PlatzID.GetValueOrDefault());
                    if (!string.IsNullOrWhiteSpace(anzeigeText))
                    {
                        if (!string.IsNullOrWhiteSpace(chargenTextRueckmeldung)) chargenTextRueckmeldung += Environment.NewLine;
                        chargenTextRueckmeldung += anzeigeText;
                    }
                }
                return chargenTextRueckmeldung;
            }
            catch (Exception ex)
            {
                TraceLog.Logger.Error(ex.Message);
                throw;
            }
        }

        /// <summary>
        /// Fills one line from the template: batch and quantity first, then dates from the batch
        /// record when the template asks for them, then the storage identifier.
        /// </summary>
        private static string GetAnzeigeChargeFormatted(Mandant man, string artikelnummer, int auspraegungId, string anzeigeCharge, string resCharge, decimal resMenge, int resPlatzId)
        {
            try
            {
                var chargenanzeige = anzeigeCharge;
                chargenanzeige = chargenanzeige.CustomReplace(resCharge, "[Charge]");
                // decimal.ToString() uses the current culture and no format string, so the
                // decimal's own scale is kept: 5.50 prints with two decimals, and with a comma
                // under a German culture.
                chargenanzeige = chargenanzeige.CustomReplace(resMenge.ToString(), "[Menge]");

                string checker;
                // The batch record is looked up once, and only if a date placeholder is present;
                // both date placeholders then share it.
                if (chargenanzeige.Contains("[Verfallsdatum]") || chargenanzeige.Contains("[DateOfManufacture]"))
                {
                    //Verfallsdatum, notwendig für 'RES_ChargentextAnzeigen'
                    checker = "[Verfallsdatum]";
                    var chargeItem = ChargeData.GetCharge(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, artikelnummer, auspraegungId, resCharge);
                    // A missing batch is only logged; the date placeholders then end up empty.
                    if (chargeItem == null) TraceLog.Logger.Warning("Charge '" + resCharge + "' nicht vorhanden");
                    if (chargenanzeige.Contains(checker))
                    {
                        // GetValueOrDefault turns a missing expiry date into DateTime.MinValue,
                        // which then goes through IsValidDate before being printed as a short
                        // date.
                        if (chargeItem != null && DateTimeHelper.IsValidDate(chargeItem.Verfallsdatum.GetValueOrDefault()))
                        {
                            chargenanzeige = chargenanzeige.CustomReplace(chargeItem.Verfallsdatum.GetValueOrDefault().ToShortDateString(), checker);
                        }
                        // Clears any placeholder still present, so a missing or invalid date
                        // leaves an empty spot instead of the placeholder text.
                        chargenanzeige = chargenanzeige.CustomReplace(string.Empty, checker);
                    }
                    //DateOfManufacture, notwendig für 'RES_ChargentextAnzeigen'
                    checker = "[DateOfManufacture]";
                    if (chargenanzeige.Contains(checker))
                    {
                        // The manufacture date comes from the user-defined field
                        // USER_DateOfManufacture and is converted with ConversionHelper.ToDateTime
                        // before the same validity check.
                        if (chargeItem != null && chargeItem.UserDefinedFields != null && chargeItem.UserDefinedFields.Contains("USER_DateOfManufacture"))
                        {
                            var manufacture = ConversionHelper.ToDateTime(chargeItem.UserDefinedFields["USER_DateOfManufacture"].Value);
                            if (DateTimeHelper.IsValidDate(manufacture))
                            {
                                chargenanzeige = chargenanzeige.CustomReplace(manufacture.ToShortDateString(), checker);
                            }
                        }
                        chargenanzeige = chargenanzeige.CustomReplace(string.Empty, checker);
                    }
                }

                // [Lager] is handled whether or not the date branch ran. The place id is resolved
                // through LagerHelper.GetLagerkennung, and a 0 from a missing PlatzID is passed
                // through unchanged.
                checker = "[Lager]";
                if (chargenanzeige.Contains(checker))
                {
                    var lagerKennung = LagerHelper.GetLagerkennung(man, resPlatzId);
                    chargenanzeige = chargenanzeige.CustomReplace(lagerKennung, checker);
                }

                return chargenanzeige;
            }
            catch (Exception ex)
            {
                TraceLog.Logger.Error(ex.Message);
                throw;
            }
        }

        /// <summary>
        /// The release states a batch may have under the setting of allowed states (250209301 sales, 250209307
        /// production), read as in Reservierung.FreigabeStatusAllowed: 0 released, 1 released + locked, 2 released +
        /// locked + not yet sampled, 3 released + not yet sampled. Any other value allows every state (null).
        /// </summary>
        public static FreigabeStatus[] FreigabeStatusAllowed(int statusAllowedValue)
        {
            // Each call returns a new array, so a caller may change it without affecting other
            // callers.
            if (statusAllowedValue == 0) return new[] { FreigabeStatus.Freigegeben };
            else if (statusAllowedValue == 1) return new[] { FreigabeStatus.Freigegeben, FreigabeStatus.Gesperrt };
            else if (statusAllowedValue == 2) return new[] { FreigabeStatus.Freigegeben, FreigabeStatus.Gesperrt, FreigabeStatus.Unbeprobt };
            else if (statusAllowedValue == 3) return new[] { FreigabeStatus.Freigegeben, FreigabeStatus.Unbeprobt };
            else return null;
        }
    }
}
