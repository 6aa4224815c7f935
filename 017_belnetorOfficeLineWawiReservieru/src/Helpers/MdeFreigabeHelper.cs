/*
 * Loads the sales or purchase documents and production orders referenced by an MdeBeleg, checks
 * their reservations, and copies those reservations onto the MdeBeleg's position references. The
 * usual order is: load the documents with GetAbfBelege or GetPpsBelege, then pass that dictionary
 * to ValidateSollChargen and to AddReservierungenAbf or AddReservierungenPps. The Add methods look
 * up each reference's ReferenzBelId in the dictionary, so the dictionary must hold every
 * referenced document id. The loaders throw on failure, while the validation methods record their
 * failures in _mdeBeleg.Errors and report through it. SplitSollChargen then rebuilds the position
 * list so that a position carrying several batches becomes one position per batch.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.OfficeLine.Wawi.MDE;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Pps;
using belnetor.Sage100.Integration.Reservierung;
using belnetor.Sage100.Integration.Reservierung.Data;
using belnetor.Shared;
using belnetor.Shared.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Sage100.Integration.Reservierung.Helper;
using belnetor.Sage100.Integration.Reservierung.Items;
using Renlarex.OfficeLine.Shared.Tools;
// the Abf documents (Wawi), not the production orders of Pps.Fertigungsauftrag
using Beleg = Renlarex.OfficeLine.Wawi.BelegEngine.Beleg;
using BelegPosition = Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition;

namespace belnetor.OfficeLine.Wawi.Reservierungen.Mde.Helpers
{
    /// <summary>
    /// Bound to one client and one MdeBeleg for its lifetime; every instance method reads or
    /// changes that single MdeBeleg.
    /// </summary>
    public class MdeFreigabeHelper
    {
        private readonly Mandant _man;
        private readonly MdeBeleg _mdeBeleg;
        /// <summary>
        /// The three switches are readonly and overwritten in the constructor, so the initial false
        /// values never reach the checks in ValidateSollChargen.
        /// </summary>
        private readonly bool _checkMengeReserviertCharge = false;
        private readonly bool _checkFreigabeStatusCharge = false;
        private readonly bool _checkLagerbestandCharge = false;

        public MdeFreigabeHelper(Mandant man, MdeBeleg mdeBeleg)
        {
            _man = man;
            _mdeBeleg = mdeBeleg;
            // Read once from the client's PropertyManager under numeric keys, so a property
            // changed after construction has no effect on this instance.
            _checkMengeReserviertCharge = ConversionHelper.ToBoolean(_man.PropertyManager.GetValue(250209333));
            _checkFreigabeStatusCharge = ConversionHelper.ToBoolean(_man.PropertyManager.GetValue(250209331));
            _checkLagerbestandCharge = ConversionHelper.ToBoolean(_man.PropertyManager.GetValue(250209332));
        }

        /// <summary>
        /// Gibt Belege (Abf) zurück für Belegids
        /// </summary>
        public Dictionary<int, Beleg> GetAbfBelege(List<int> belIds, string referenzTyp)
        {
            // The comparison ignores case, so "ek" also selects Einkauf; any other value,
            // including an empty string, selects Verkauf, and a null referenzTyp throws
            // NullReferenceException on ToUpper.
            var erfassungsart = referenzTyp.ToUpper() == "EK" ? Erfassungsart.Einkauf : Erfassungsart.Verkauf;
            var belege = new Dictionary<int, Beleg>();
            // Distinct makes duplicate ids load once; without it Dictionary.Add would throw on the
            // second copy, e.g. ids [5, 5, 7] give two loads and two entries.
            foreach (var belId in belIds.Distinct())
            {
                var beleg = new Beleg(_man, erfassungsart);
                // A single failed load aborts the whole call with error 25020, and documents
                // already loaded in this call are not returned.
                if (!beleg.Load(belId))
                    throw new OfficeLineException(25020,
                        string.Format("Abf-Beleg (int. BelID {0} kann nicht geladen werden.", belId));
                belege.Add(belId, beleg);
            }
            return belege;
        }

        /// <summary>
        /// Gibt Belege (Pps) zurück für Belegids
        /// </summary>
        public Dictionary<int, Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg> GetPpsBelege(List<int> belIds)
        {
            var belege = new Dictionary<int, Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg>();
            // Same contract as GetAbfBelege: duplicates are loaded once, and the first id that
            // fails to load throws error 25020.
            foreach (var belId in belIds.Distinct())
            {
                var beleg = new Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg(_man);
                if (!beleg.Load(belId))
                    throw new OfficeLineException(25020,
                        string.Format("Fertigungsauftrag {0} kann nicht geladen werden.", belId));
                belege.Add(belId, beleg);
            }
            return belege;
        }

        /// <summary>
        /// Prüft, ob statt Soll-Chargen auch Soll-Bewegung mit Charge erstellt werden darf.
        /// </summary>
        public bool ValidateSollChargen(Dictionary<int, Beleg> belege)
        {
            // The allowed release states arrive as one integer, which
            // ReservierungsFunctions.FreigabeStatusAllowed later turns into an array; sales
            // documents and production orders read these settings from different property keys.
            var freigabeStatiAllowed = ConversionHelper.ToInt32(_man.PropertyManager.GetValue(250209301));
            var sperrlagerAllowed = ConversionHelper.ToBoolean(_man.PropertyManager.GetValue(250209320));

            foreach (var beleg in belege.Values)
            {
                // As soon as a document that is not Verkauf is reached, the method returns true
                // without checking the remaining documents or looking at Errors.
                if (beleg.Erfassungsart != Erfassungsart.Verkauf)
                    return true;

                // Only positions that need a batch and have a positive base quantity are checked;
                // positions without reservations are skipped below.
                foreach (var pos in beleg.Positionen.Where(p => p.ChargenPflicht != Chargenpflicht.keine &&
                                                                p.MengeBasis > 0))
                {
                    var resList = ReservierungDataAbf.GetAbf(_man, pos);
                    if (resList.Count == 0)
                        continue;

                    ValidateSollChargen(resList, pos.ArtikelItem(_man), pos.Handle, pos.MengeBasis, pos.Positionsnummer,
                        freigabeStatiAllowed, sperrlagerAllowed);
                }
            }

            // The result covers every entry in Errors, including ones recorded before this call.
            return _mdeBeleg.Errors.Count == 0;
        }

        /// <summary>
        /// Prüft, ob statt Soll-Chargen auch Soll-Bewegung mit Charge erstellt werden darf.
        /// </summary>
        public bool ValidateSollChargen(Dictionary<int, Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg> belege)
        {
            var freigabeStatiAllowed = ConversionHelper.ToInt32(_man.PropertyManager.GetValue(250209307));
            var sperrlagerAllowed = ConversionHelper.ToBoolean(_man.PropertyManager.GetValue(250209321));

            foreach (var beleg in belege.Values)
            {
                // Only material positions (resource type "MA", in any case) with a positive
                // production quantity are checked.
                foreach (var pos in beleg.Positionen
                    .Where(p => p.RessourceTyp.ToUpper() == "MA" &&
                                p.Fertigungsmenge > 0))
                {
                    var resList = ReservierungDataPpsFa.Get(_man, pos);
                    if (resList.Count == 0)
                        continue;

                    // The production quantity is converted to the base unit because the shared
                    // overload compares it with the reservations' MengeBasis.
                    var mengeBasis = pos.GetMengenCalculator(_man).GetMengeBasis(pos.Fertigungsmenge,
                        belnetor.Shared.FromSage.ArtikelMengenart.MengeBasis, false);

                    ValidateSollChargen(resList, pos.ArtikelItem(_man), pos.BelegPositionsHandle, mengeBasis,
                        pos.PositionExternAnzeige, freigabeStatiAllowed, sperrlagerAllowed);
                }
            }

            return _mdeBeleg.Errors.Count == 0;
        }

        /// <summary>
        /// Does nothing when the document type has no target-batch mode or there are no
        /// reservations. For each reference on a data position that points to referenzBelPosId, the
        /// checks run inside their own try block, so one failing reference does not stop the
        /// others. The checks do not read mdePosRef, so each matching reference repeats them and
        /// can record the same error again.
        /// </summary>
        public void ValidateSollChargen(ReservierungenList reservierungen, ArtikelItem artikelItem, int referenzBelPosId, decimal mengeBasis, string positionsnummer, int freigabeStatiAllowed, bool sperrlagerAllowed)
        {
            if (MdeBelegarten.MdeBelegartSollChargenModus(_man, _mdeBeleg.MdeBelegKennzeichen) == MdeEnum.aoMdeSollModusTypen.Nicht_Vorhanden)
                return;

            if (reservierungen.Count == 0)
                return;

            // Converted once, outside the loop, because the same allowed states apply to every
            // reservation.
            var allowedFreigabeStati = ReservierungsFunctions.FreigabeStatusAllowed(freigabeStatiAllowed);

            foreach (var mdePosRef in _mdeBeleg.MdePositionen
                .Where(p => p.lPosType == MdeEnum.aoMdePositionsTypen.Positionsdaten)
                .SelectMany(p => p.MdePosReferenzen.Where(r => r.ReferenzBelPosId == referenzBelPosId)))
            {
                try
                {
                    // Null reservation quantities count as 0, e.g. reservations of 3 and null
                    // against a position of 5 give 3 < 5 and an error when the switch is on; the
                    // throw also skips the batch checks for this reference.
                    if (reservierungen.Sum(r => r.MengeBasis ?? 0) < mengeBasis && _checkMengeReserviertCharge)
                        throw new OfficeLineException(2520, "Anzahl der Reservierungen stimmt nicht mehr Menge der Position " + positionsnummer + " überein.");

                    foreach (var reservierung in reservierungen.Where(r => !string.IsNullOrWhiteSpace(r.Charge)))
                    {
                        // Looked up through the main device's current connection and transaction,
                        // by article, variant (0 when AuspraegungId is null) and batch.
                        var charge = ChargeData.GetCharge(_man.MainDevice.RealConnection(), _man.MainDevice.RealTransaction(), _man.Id, reservierung.Artikelnummer, reservierung.AuspraegungId ?? 0, reservierung.Charge);
                        // Batch names starting with "EK:" or "PPS:" may be missing from the batch
                        // table, but the release-status check below still throws for them when it
                        // is enabled.
                        if (charge == null && !reservierung.Charge.StartsWith("EK:") && !reservierung.Charge.StartsWith("PPS:"))
                            throw new OfficeLineException(string.Format("Die Charge {0}::{1}::{2} ist nicht vorhanden.", reservierung.Artikelnummer, reservierung.AuspraegungId, reservierung.Charge));

                        if (_checkFreigabeStatusCharge)
                        {
                            if (charge == null)
                                throw new OfficeLineException(string.Format("Prüfung auf Charge-Status nicht möglich. Die Charge {0}::{1}::{2} ist nicht vorhanden. ", reservierung.Artikelnummer, reservierung.AuspraegungId, reservierung.Charge));
                            ValidateFreigabeStatusCharge(charge, allowedFreigabeStati);
                        }

                        // ignoreSperrlager is the inverse of sperrlagerAllowed, so when blocked
                        // stores are not allowed, their stock is left out of the count.
                        if (_checkLagerbestandCharge)
                            ValidateLagerbestandCharge(artikelItem, reservierung, !sperrlagerAllowed);
                    }
                }
                catch (Exception ex)
                {
                    _mdeBeleg.Errors.AppendException(ex);
                }
            }
        }

        /// <summary>
        /// A null array means every release state is accepted; otherwise the batch's
        /// abaFreigabeStatus must be in the array.
        /// </summary>
        private static void ValidateFreigabeStatusCharge(ChargeItem charge, FreigabeStatus[] allowedFreigabeStati = null)
        {
            if (allowedFreigabeStati == null)
                return;

            if (!allowedFreigabeStati.Contains(charge.abaFreigabeStatus))
                throw new OfficeLineException("Der Freigabe-Status der Charge " + charge.CollectionKey + " ist nicht erlaubt.");
        }

        private void ValidateLagerbestandCharge(ArtikelItem artikelItem, Reservierung reservierung, bool ignoreSperrlager)
        {
            // Only articles whose batch requirement is "muss" are checked; a null Chargenpflicht
            // is treated as the enum's default value.
            if (artikelItem.Chargenpflicht.GetValueOrDefault() != Chargenpflicht.muss)
                return;

            var bestandList = Sage100.Integration.Lager.LagerbestandData.GetChargeBestand(_man, artikelItem, reservierung.AuspraegungId ?? 0, new[] { reservierung.Charge }, null, null, ignoreSperrlager);
            // The stock of that one batch, summed over all returned rows, must cover the reserved
            // quantity, e.g. rows of 2 and 1 against a reservation of 4 fail.
            if (bestandList.Sum(b => b.MengeBasis) < (reservierung.MengeBasis ?? 0))
                throw new OfficeLineException(
                    string.Format("Der Bestand der Charge {0}::{1}::{2} ist nicht ausreichend.",
                        reservierung.Artikelnummer, reservierung.AuspraegungId, reservierung.Charge));
        }

        /// <summary>
        /// An empty dictionary returns true and changes nothing. Every reference on a data position
        /// in MdePositionenAll is visited, and a reference whose position handle is not in the
        /// loaded document is skipped, so it is not reduced either. The method returns false only
        /// when reduction is on and no MdePositionen remain afterwards.
        /// </summary>
        public bool AddReservierungenAbf(Dictionary<int, Beleg> belege)
        {
            if (!belege.Any())
                return true;

            // Reduction never applies to purchase references and otherwise depends on a client
            // property; a null ReferenzTyp throws on ToUpper.
            var reduceMengen = _mdeBeleg.ReferenzTyp.ToUpper() != "EK" &&
                               ConversionHelper.ToBoolean(_man.PropertyManager.GetValue(250209340));

            foreach (var mdePosRef in _mdeBeleg.MdePositionenAll
                .Where(p => p.lPosType == MdeEnum.aoMdePositionsTypen.Positionsdaten)
                .SelectMany(p => p.MdePosReferenzen))
            {
                var belPos = belege[mdePosRef.ReferenzBelId].Positionen.FirstOrDefault(x => x.Handle == mdePosRef.ReferenzBelPosId);
                if (belPos == null)
                    continue;

                if (mdePosRef.ReferenzBelPosStId > 0)
                {
                    // Every top-level bill-of-material entry is handed on, and the recursive
                    // overload keeps only the entry whose handle matches ReferenzBelPosStId.
                    foreach (var stck in belPos.Stueckliste)
                        AddReservierungenAbf(stck, mdePosRef);
                }
                else
                {
                    var resList = ReservierungDataAbf.GetAbf(_man, belPos);
                    AddReservierungen(resList, mdePosRef);

                    // Serial numbers already booked on the position's stock entries are added as
                    // reservations that carry nothing but the serial number.
                    var resList2 = GetReservierungSeriennummern(_man, belPos);
                    AddReservierungen(resList2, mdePosRef);
                }

                // Runs after the reservations have been added, because the reduction reads the
                // reference's Chargen and Seriennummern.
                if (reduceMengen)
                    ReduceMengenToMengeReserviert(mdePosRef);
            }

            if (reduceMengen)
            {
                // Positions reduced to 0 are removed before the emptiness check, so a document
                // where nothing was reserved ends with error 25020 and false.
                RemoveMdePositionMengeNull();

                if (!_mdeBeleg.MdePositionen.Any())
                {
                    _mdeBeleg.Errors.AppendError(25020,
                        "Keine freizugebenden Positionen (keine Mengen reserviert).");
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Customer bill-of-material entries (KundenKD) are searched recursively first, and any
        /// entry whose handle matches then gets its reservations; children of other entry types are
        /// not searched.
        /// </summary>
        private void AddReservierungenAbf(BelegStueckliste stck, MdePositionReferenz mdePosRef)
        {
            if (stck.Stuecklistentyp == Stuecklistentyp.KundenKD)
            {
                foreach (var subStck in stck.Stuecklisten)
                    AddReservierungenAbf(subStck, mdePosRef);
            }

            if (mdePosRef.ReferenzBelPosStId != stck.Handle)
                return;

            var resList = ReservierungDataAbf.GetAbf(_man, stck);
            AddReservierungen(resList, mdePosRef);

            var resList2 = GetReservierungSeriennummern(_man, stck);
            AddReservierungen(resList2, mdePosRef);
        }

        /// <summary>
        /// Unlike the Abf version, this adds no serial numbers from stock entries, does no quantity
        /// reduction and returns no result.
        /// </summary>
        public void AddReservierungenPps(Dictionary<int, Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg> belege)
        {
            if (!belege.Any())
                return;

            foreach (var mdePosRef in _mdeBeleg.MdePositionenAll
                .Where(p => p.lPosType == MdeEnum.aoMdePositionsTypen.Positionsdaten)
                .SelectMany(p => p.MdePosReferenzen))
            {
                // Here "MA" is compared exactly, whereas ValidateSollChargen uppercases
                // RessourceTyp first.
                var belPos = belege[mdePosRef.ReferenzBelId].Positionen
                    .FirstOrDefault(x => x.RessourceTyp == "MA" && x.BelegPositionsHandle == mdePosRef.ReferenzBelPosId);

                if (belPos == null)
                    continue;

                    var resList = ReservierungDataPpsFa.Get(_man, belPos);
                    AddReservierungen(resList, mdePosRef);
            }
        }

        /// <summary>
        /// The loop runs once for each position counted at the start, each time taking the first
        /// element of MdePositionenAll, adding its replacement positions through addPosition, and
        /// then removing the original.
        /// </summary>
        public void SplitSollChargen()
        {
            var count = _mdeBeleg.MdePositionenAll.Count;
            while (count > 0) 
            {
                var mdePos = _mdeBeleg.MdePositionenAll.ElementAt(0);
                var mdePosRefChargen = mdePos.MdePosReferenzen.SelectMany(r => r.MdePosRefChargen.ToList());
                var chargen = mdePosRefChargen.Select(c => c.Charge).Distinct();

                // With more than one distinct batch across all references, each reference and
                // batch pair becomes its own position holding one reference and one batch; e.g.
                // batches A = 2 and B = 3 give positions with base quantities 2 and 3. Otherwise
                // the position is copied whole.
                if (chargen.Count() > 1)
                {
                    foreach (var mdePosRef in mdePos.MdePosReferenzen)
                    {
                        foreach (var mdePosRefCharge in mdePosRef.MdePosRefChargen)
                        {
                            var mdePosNew = _mdeBeleg.addPosition();
                            mdePosNew.CopyValues(mdePos);

                            var mdePosRefNew = mdePosNew.addMdePositionReferenz();
                            mdePosRefNew.CopyValues(mdePosRef);

                            var mdePosRefChargeNew = mdePosRefNew.AddMdePositionCharge(mdePosRefCharge.Charge);
                            mdePosRefChargeNew.CopyValues(mdePosRefCharge, false);
                            // The reference and the position both take the batch's quantity as
                            // their base quantity, converted to the position's unit through
                            // ConvertBasisMenge.
                            mdePosRefNew.MengeBasis = mdePosRefChargeNew.Menge;
                            mdePosRefNew.Menge = mdePos.ConvertBasisMenge(mdePosRefNew.MengeBasis, (ArtikelMengenart)mdePosNew.MengeArt);
                            mdePosNew.MengeBasis = mdePosRefCharge.Menge;
                            mdePosNew.Menge = mdePosNew.ConvertBasisMenge(mdePosNew.MengeBasis, (ArtikelMengenart)mdePosNew.MengeArt);
                        }
                    }
                }
                else
                {
                    var mdePosNew = _mdeBeleg.addPosition();
                    mdePosNew.CopyValues(mdePos, true);
                }
                
                _mdeBeleg.MdePositionenAll.Remove(mdePos);
                count--;
            }        
        }

        private void AddReservierungen(ReservierungenList resList, MdePositionReferenz mdePosRef)
        {
            if (resList.Count <= 0)
                return;

            // Each kind of entry is added only when the reference has none of that kind yet and
            // the document type has a target mode for it, so entries already present are neither
            // overwritten nor merged.
            var addChargen = mdePosRef.MdePosRefChargen.Count == 0 &&
                             MdeBelegarten.MdeBelegartSollChargenModus(_man, _mdeBeleg.MdeBelegKennzeichen) != MdeEnum.aoMdeSollModusTypen.Nicht_Vorhanden;
            var addSeriennummern = mdePosRef.MdePosRefSeriennummern.Count == 0 &&
                                   MdeBelegarten.SollSeriennummernModus(_man, _mdeBeleg.MdeBelegKennzeichen) != MdeEnum.aoMdeSollModusTypen.Nicht_Vorhanden;

            var addVersandeinheiten = mdePosRef.MdePosRefPaletten.Count == 0 &&
                                      MdeBelegarten.SollVersandeinheitenModus(_man, _mdeBeleg.MdeBelegKennzeichen) != MdeEnum.aoMdeSollModusTypen.Nicht_Vorhanden;

            resList.ForEach(r =>
            {
                // Reservation names starting with "EK:" or "PPS:" are not copied as batches or
                // serial numbers.
                if (
                    addChargen &&
                    r.Charge != null &&
                    !r.Charge.StartsWith("EK:") &&
                    !r.Charge.StartsWith("PPS:"))
                    AddReservierungenCharge(r, mdePosRef);

                if (
                    addSeriennummern &&
                    r.Seriennummer != null &&
                    !r.Seriennummer.StartsWith("EK:") &&
                    !r.Seriennummer.StartsWith("PPS:"))
                    AddReservierungenSeriennummer(r, mdePosRef);

                // Tried for every reservation; reservations without a shipping unit are dropped
                // inside AddReservierungenVersandeinheit.
                if (addVersandeinheiten)
                    AddReservierungenVersandeinheit(r, mdePosRef);
            });
        }

        private static void AddReservierungenCharge(Reservierung reservierung, MdePositionReferenz mdePosRef)
        {
            if (string.IsNullOrWhiteSpace(reservierung.Charge))
                return;

            var mdePosChRef = mdePosRef.AddMdePositionCharge(reservierung.Charge);
            // The batch quantity is the reservation's base quantity, or 0 when that is null.
            mdePosChRef.Menge = reservierung.MengeBasis ?? 0;
        }

        private static void AddReservierungenSeriennummer(Reservierung reservierung, MdePositionReferenz mdePosRef)
        {
            if (string.IsNullOrWhiteSpace(reservierung.Seriennummer))
                return;

            mdePosRef.AddMdePositionSeriennummer(reservierung.Seriennummer);
        }

        private static void AddReservierungenVersandeinheit(Reservierung reservierung, MdePositionReferenz mdePosRef)
        {
            if ((reservierung.Versandeinheit ?? 0) == 0)
                return;

            // The pallet is keyed by the shipping unit number as text and the document year (0
            // when null); its quantity is converted using the parent position's MengeArt.
            var mdePosPalRef = mdePosRef.AddMdePositionPalette(((reservierung.Versandeinheit) ?? 0).ToString(), (reservierung.Belegjahr ?? 0));
            mdePosPalRef.StID = (reservierung.StId ?? 0);
            mdePosPalRef.MengeBasis = reservierung.MengeBasis ?? 0;
            mdePosPalRef.Menge = mdePosRef.Parent.ConvertBasisMenge(reservierung.MengeBasis ?? 0, (ArtikelMengenart)mdePosRef.Parent.MengeArt);
        }

        /// <summary>
        /// The new base quantity is the smallest of the current one, the batch total (for
        /// batch-required articles) and the serial count (for serial-required articles, when above
        /// 0); e.g. 10 with batches 4 + 3 and 5 serials gives 5. No batches reduce it to 0, but no
        /// serials leave it as is.
        /// </summary>
        private static void ReduceMengenToMengeReserviert(MdePositionReferenz mdePosRef)
        {
            var newMengeBasis = mdePosRef.MengeBasis;

            if (mdePosRef.Parent.Chargenpflicht > Chargenpflicht.keine)
            {
                var chargenMenge = mdePosRef.Chargen.Sum(b => b.Menge);
                if (chargenMenge < newMengeBasis)
                    newMengeBasis = chargenMenge;
            }
            if (mdePosRef.Parent.Nachweispflicht > Seriennummernpflicht.keine)
            {
                var snMenge = ConversionHelper.ToDecimal(mdePosRef.Seriennummern.Count);
                if (snMenge > 0 && snMenge < newMengeBasis)
                    newMengeBasis = snMenge;
            }

            // When nothing changed, the parent's totals are not recalculated.
            if (mdePosRef.MengeBasis == newMengeBasis)
                return;

            mdePosRef.MengeBasis = newMengeBasis;
            mdePosRef.Menge = mdePosRef.Parent.ConvertBasisMenge(newMengeBasis, (ArtikelMengenart)mdePosRef.Parent.MengeArt);
            // The parent position's quantities are rebuilt as sums over all its references, not
            // just the reduced one.
            mdePosRef.Parent.Menge = mdePosRef.Parent.MdePosReferenzen.Sum(b => b.Menge);
            mdePosRef.Parent.MengeBasis = mdePosRef.Parent.MdePosReferenzen.Sum(b => b.MengeBasis);
        }

        private void RemoveMdePositionMengeNull()
        {
            if (!_mdeBeleg.MdePositionenAll.Any(b => b.lPosType == MdeEnum.aoMdePositionsTypen.Positionsdaten && b.MengeBasis <= 0))
                return;

            // Iterates backwards so that RemoveAt does not shift the indices still to be visited;
            // only data positions with a base quantity of 0 or less are removed.
            for (int i = _mdeBeleg.MdePositionenAll.Count - 1; i >= 0; i--)
            {
                if (_mdeBeleg.MdePositionenAll[i].lPosType != MdeEnum.aoMdePositionsTypen.Positionsdaten)
                    continue;

                if (_mdeBeleg.MdePositionenAll[i].MengeBasis <= 0)
                    _mdeBeleg.MdePositionenAll.RemoveAt(i);
            }
        }

        /// <summary>
        /// Ermittlung der Seriennummern-Reservierungen mit Lagereingänge
        /// </summary>
        private static ReservierungenList GetReservierungSeriennummern(Mandant mandant, BelegPosition belegPosition)
        {
            // Only stock entries that have serial numbers are passed on; the shared overload
            // applies the same filter again.
            return GetReservierungSeriennummern(mandant,
                belegPosition.Lagerplatz.Where(b => b.SeriennummernEintraege != null && b.SeriennummernEintraege.Any()));
        }

        /// <summary>
        /// Ermittlung der Seriennummern-Reservierungen mit Lagereingänge
        /// </summary>
        private static ReservierungenList GetReservierungSeriennummern(Mandant mandant, BelegStueckliste stck)
        {
            return GetReservierungSeriennummern(mandant,
                stck.Lagerplatz.Where(b => b.SeriennummernEintraege != null && b.SeriennummernEintraege.Any()));
        }

        /// <summary>
        /// Ermittlung der Seriennummern-Reservierungen mit Lagereingänge
        /// </summary>
        private static ReservierungenList GetReservierungSeriennummern(Mandant mandant, IEnumerable<LagerPosition> lagerPositionen)
        {
            // Returns an empty list for null or empty input. The reservations created carry only a
            // serial number, so AddReservierungen can only add a serial number from them.
            var resList = new ReservierungenList();
            if (lagerPositionen == null || !lagerPositionen.Any())
                return resList;

            var lagerSn = lagerPositionen.Where(b => b.SeriennummernEintraege != null && b.SeriennummernEintraege.Any());
            foreach (var lagerPosSn in lagerSn)
            {
                // Duplicates are removed across all stock entries without regard to case, e.g.
                // "ab1" and "AB1" give one reservation, the first one seen.
                foreach (var sNr in lagerPosSn.SeriennummernEintraege.Where(s => !resList.Any(b => b.Seriennummer.ToLower() == s.Seriennummer.ToLower())))
                    resList.Add(new Reservierung(mandant) { Seriennummer = sNr.Seriennummer });
            }

            return resList;
        }
    }
}
