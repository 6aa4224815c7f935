/*
 * Keeps an MDE document's in-memory position tree in step with the edit view, and converts between
 * reference entries and capture rows. The public deletion method reads the view's
 * 'MdeBelegPositionenReferenz' rows and compares them with the flattened positions of the
 * MdeBeleg. It hands each missing position or reference to a private overload, which removes it
 * from the parent or sub-position list. GetBelegErfassungPositionFromReferenzPosition builds a
 * BelegErfassungPosition from a reference and its parent position, and
 * SetPositionsPropertysFromErfassungPosition writes such a row back onto a reference and a parent.
 * The remaining members fill display fields, load the article, copy parameter dictionaries and
 * pallets, and find list entries from the end.
 */
using belnetor.Mde;
using belnetor.Sage100.Integration.Lager;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Shared;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using ArtikelMengenart = belnetor.Shared.FromSage.ArtikelMengenart;

namespace belnetor.Sage100.Wawi.Mde.RealTimeData.DataServices
{
    public static class BelegHelper
    {
        /// <summary>
        /// Führt eine Löschung von Positionen durch. Ermittelt anhand der in 'MdeBelegPositionenReferenz' vorgemerkte Löschungen von Positionen (Banfs &amp; Besteller-Aufträge)
        /// &amp; delegiert diese an 'HandleDeletedBelegPositionen(MdeBelegPosition, MdeBelegPositionReferenz)' weiter.
        /// </summary>
        public static void HandleDeletedBelegPositionen(DataContainer data, MdeBeleg mdeBeleg)
        {
            // Both arguments are required, but a missing 'MdeBelegPositionenReferenz' child simply
            // ends the method without touching any position.
            if (data == null) throw new ArgumentNullException(nameof(data));
            if (mdeBeleg == null) throw new ArgumentNullException(nameof(mdeBeleg));

            // The direct cast throws if the child exists but is not a DataContainerSet; a null
            // child passes the cast and is handled on the next line.
            var positionenRefSet = (DataContainerSet)data.GetChild("MdeBelegPositionenReferenz");
            if (positionenRefSet == null) return;

            // Aktuelle vorgemerkte Refs indizieren, Parent-Positionen als Key
            var requestedMap = new Dictionary<PosKey, HashSet<int>>();
            foreach (DataContainer posRefContainer in positionenRefSet)
            {
                // Rows already marked Deleted are left out of the map, so the references they
                // carry count as removed in the comparison below.
                if (posRefContainer.State == DataContainerState.Deleted) continue;

                var belPosId = ConversionHelper.ToInt32(posRefContainer["POS_MdeBelPosId"]);
                var belPosStId = ConversionHelper.ToInt32(posRefContainer["POS_MdeBelPosStId"]);
                var refBelPosID = ConversionHelper.ToInt32(posRefContainer["POS_ReferenzBelPosID"]);

                // Rows are grouped by position ID plus sub-position ID; several rows for the same
                // pair add their reference position IDs to one set, and duplicates collapse.
                // Example: rows (10,0,100) and (10,0,101) give key (10,0) with the set {100, 101}.
                var key = new PosKey(belPosId, belPosStId);
                if (!requestedMap.TryGetValue(key, out var set))
                {
                    set = new HashSet<int>();
                    requestedMap.Add(key, set);
                }

                set.Add(refBelPosID);
            }

            // Alle im MdeBeleg vorhandenen MdePositionen die in der aktuellen Anzeige gelöscht wurden (d.h. in 'MdeBelegPositionenReferenz' nicht mehr zu finden sind)
            // Zwischen-Liste zum sicheren Entfernen/Prunen nach Abschluss des Enumerations
            var deletedEntries = new List<DeletedEntry>();
            foreach (var mdePos in mdeBeleg.PositionenFlattern())
            {
                // A null sub-position ID is read as 0, so top-level positions match the keys built
                // from the rows. Example: the map holds (10,0) → {100,101} and position 10 carries
                // references 100, 101 and 102, so only 102 is queued. A position 11 with no key at
                // all is queued with a null reference, which means the whole position goes.
                var key = new PosKey(mdePos.MdeBelPosID, mdePos.MdeBelPosStID ?? 0);
                if (!requestedMap.TryGetValue(key, out var set))
                {
                    // Nicht in der gemerkten Liste -> gesamter Parent wurde gelöscht
                    deletedEntries.Add(new DeletedEntry(mdePos, null));
                }
                else
                {
                    // A position that is still listed but has no references gives nothing to
                    // remove.
                    if (mdePos.Referenzen == null || mdePos.Referenzen.Count == 0) continue;
                    for (int i = 0; i < mdePos.Referenzen.Count; i++)
                    {
                        var mdeRef = mdePos.Referenzen[i];
                        // Only ReferenzBelPosID is compared here; the sub-position part of a
                        // reference plays no role in this check.
                        if (!set.Contains(mdeRef.ReferenzBelPosID))
                            deletedEntries.Add(new DeletedEntry(mdePos, mdeRef));
                    }
                }
            }

            // Pruning (Positionen löschen/Ref entfernen) jetzt, da die Enumeration vorbei ist
            for (int i = 0; i < deletedEntries.Count; i++)
            {
                var e = deletedEntries[i];
                // Entries are handled in the order they were collected. Each call searches its
                // list again instead of reusing an index, so earlier removals do not shift a later
                // target. If a parent was already removed, the lookup for its sub-position fails
                // and the call returns without change.
                HandleDeletedBelegPositionen(e.Position, e.MissingRef);
            }
        }

        /// <summary>
        /// Löschung von Positionen (Banfs, Besteller-Aufträge) mit dem zugeordneten 'MdeBelegPositionReferenz'-DataObject.
        /// </summary>
        /// <param name="mdePos">&lt;MdeBelegPosition&gt; aus der das Referenzen-DataObject gelöscht werden soll.</param>
        /// <param name="posRef">&lt;MdeBelegPositionReferenz&gt; Referenzen-DataObject das aus einer Position gelöscht werden soll.</param>
        private static void HandleDeletedBelegPositionen(MdeBelegPosition mdePos, MdeBelegPositionReferenz posRef)
        {
            // Nothing happens when the position, its parent or the parent's position list is
            // missing.
            if ((mdePos?.Parent?.Positionen) == null) return;

            var parentList = mdePos.Parent.Positionen;
            // The search matches on MdeBelPosID only and runs from the end, so with duplicate IDs
            // the last entry is the one affected. For a sub-position, the entry found here is the
            // one whose SubPositionen list is searched next.
            var parentIndex = FindLastIndex(parentList, p => p.MdeBelPosID == mdePos.MdeBelPosID);
            if (parentIndex < 0) return;

            var curParentPos = parentList[parentIndex];

            // A null reference means the whole position disappeared from the view, so it is
            // removed outright, whatever references it still holds.
            if (posRef == null)
            {
                // A sub-position ID of 0 or null marks a top-level entry, which is removed from
                // the parent list itself. Any other value is looked up by sub-position ID in the
                // found entry's SubPositionen.
                if ((mdePos.MdeBelPosStID ?? 0) == 0)
                {
                    // Highlevel-Position/SubSet um Eintrag bereinigen
                    parentList.RemoveAt(parentIndex);
                }
                else
                {
                    // Unterposition
                    var subList = curParentPos.SubPositionen;
                    // A missing or empty sub-list, or no matching sub-position, leaves everything
                    // unchanged.
                    if (subList == null || subList.Count == 0) return;

                    int subIndex = FindLastIndex(subList, sp => sp.MdeBelPosStID == mdePos.MdeBelPosStID);
                    if (subIndex < 0) return;

                    subList.RemoveAt(subIndex);
                }

                return;
            }

            // posRef != null
            if ((mdePos.MdeBelPosStID ?? 0) == 0)
            {
                // Highlevel-Position/SubSet
                RemoveReferenceAndPrune(curParentPos, posRef, () => parentList.RemoveAt(parentIndex));
            }
            else
            {
                // Unterposition mit Referenz
                var subList = curParentPos.SubPositionen;
                if (subList == null || subList.Count == 0) return;

                int subIndex = FindLastIndex(subList, sp => sp.MdeBelPosStID == mdePos.MdeBelPosStID);
                if (subIndex < 0) return;

                var subPos = subList[subIndex];
                // Same rule one level down: the sub-position is dropped from SubPositionen once
                // its last reference is gone.
                RemoveReferenceAndPrune(subPos, posRef, () => subList.RemoveAt(subIndex));
            }
        }

        /// <summary>
        /// Creates a position through the document's AddPosition and copies the machine, session
        /// and document IDs so it belongs to the same record. It then marks the position as an
        /// article position.
        /// </summary>
        public static MdeBelegPosition AddNewMdePosition(MdeBeleg beleg, short index)
        {
            var pos = beleg.AddPosition(null);
            pos.MachineID = beleg.MachineID;
            pos.SessionID = beleg.SessionID;
            pos.MdeBelID = beleg.MdeBelID;
            pos.PosIndex = index + 1; // Es geht um Beleg-interne Indexe (Position-Reihenfolge), die Indexe starten nicht bei 0 sondern bei 1.
            pos.PosType = MdePositionsType.Artikel;

            return pos;
        }

        /// <summary>
        /// Builds a capture row from a reference entry. Quantities, processing state, cost objects,
        /// delivery date, errors and reference numbers come from the reference. Article, units,
        /// prices, flags, timing and layout data come from its parent position, so posRef.Parent
        /// must be set. Nullable values become 0 or the type default, and hatRVB is stored as
        /// MitPaletten and decides whether pallet data is copied.
        /// </summary>
        public static BelegErfassungPosition GetBelegErfassungPositionFromReferenzPosition(Mandant mandant, MdeBelegPositionReferenz posRef, bool hatRVB)
        {
            // IstNachweispflicht and IstChargenpflicht test only bit 0 of the raw value: 3 gives
            // true, 2 gives false, and null counts as 0 and gives false. MdeBelPosStID falls back
            // to 0 as elsewhere in this class, and MengeArt is stored as its short value.
            var erfPos = new BelegErfassungPosition
            {
                AenderungsNr = posRef.AenderungsNr,
                Mandant = posRef.Mandant,
                MachineID = posRef.MachineID,
                SessionID = posRef.SessionID,
                MdeBelID = posRef.MdeBelID,
                MdeBelPosID = posRef.MdeBelPosID,
                MdeBelPosStID = posRef.Parent.MdeBelPosStID ?? 0,

                ReferenzBelPosID = posRef.ReferenzBelPosID,
                ReferenzBelPosStID = posRef.ReferenzBelPosStID,

                BelegnummerELBELOR = posRef.BelegnummerELBELOR,
                BelIdELBELOR = posRef.BelIdELBELOR,
                BelPosIdELBELOR = posRef.BelPosIdELBELOR,

                ArtikelItem = posRef.Parent.ArtikelItem,
                Artikelnummer = posRef.Parent.Artikelnummer,
                AuspraegungID = posRef.Parent.AuspraegungID,
                EANNummer = posRef.Parent.EANNummer,
                Bezeichnung1 = posRef.Parent.Bezeichnung1,
                Bezeichnung2 = posRef.Parent.Bezeichnung2,

                Menge = posRef.Menge ?? 0,
                MengeNKS = posRef.Parent.MengeNKS,
                MengeUmrechnung = posRef.Parent.MengeUmrechnung,

                MengeBasis = posRef.MengeBasis ?? 0,
                MengeBasiseinheit = posRef.Parent.MengeBasiseinheit,
                MengeBasisNKS = posRef.Parent.MengeBasisNKS,

                MengeVerarbeitet = posRef.MengeVerarbeitet ?? 0,
                Mengeneinheit = posRef.Parent.Mengeneinheit,
                MengeArt = (short)(posRef.Parent.MengeArt ?? default(ArtikelMengenart)),

                Einzelpreis = posRef.Parent.Einzelpreis ?? 0,
                Gesamtpreis = posRef.Parent.Gesamtpreis ?? 0,
                Rabatt = posRef.Parent.Rabatt ?? 0,
                Rabattbetrag = posRef.Parent.Rabattbetrag ?? 0,

                Nachweispflicht = posRef.Parent.Nachweispflicht ?? 0,
                IstNachweispflicht = ((posRef.Parent.Nachweispflicht ?? 0) & 1) == 1, // bitmask -> [0|1] & 0001
                Chargenpflicht = posRef.Parent.Chargenpflicht ?? 0,
                IstChargenpflicht = ((posRef.Parent.Chargenpflicht ?? 0) & 1) == 1, // bitmask -> [0|1] & 0001

                SollbelegBelPosId = posRef.Parent.SollbelegBelPosId ?? 0,
                LagerplatzID = posRef.Parent.LagerPlatzID,
                HerkunftsLPKennung = posRef.Parent.HerkunftsLPKennung ?? 0,

                IstVerarbeitet = posRef.IstVerarbeitet,
                Kostenstelle = posRef.Kostenstelle,
                Kostentraeger = posRef.Kostentraeger,
                Liefertermin = posRef.Liefertermin,

                MdeFehler = posRef.MdeFehler,
                MdeWarnungen = posRef.MdeWarnungen,
                PosIndex = posRef.Parent.PosIndex ?? 0,
                PosType = posRef.Parent.PosType,

                MengeBasisEinheit = posRef.Parent.MengeBasiseinheit,
                Parent = posRef.Parent,
                BearbeitetVon = posRef.Parent.BearbeitetVon,
                FarbeIDHex = posRef.Parent.FarbeIDHex,
                InBearbeitung = posRef.Parent.InBearbeitung,
                Memo = posRef.Parent.Memo,

                MdeErfassungBeginn = posRef.Parent.MdeErfassungBeginn ?? default(DateTime),
                MdeErfassungDauer = posRef.Parent.MdeErfassungDauer ?? default(decimal),
                MdeErfassungEnde = posRef.Parent.MdeErfassungEnde ?? default(DateTime),
                MdeErfassungPauseBeginn = posRef.Parent.MdeErfassungPauseBeginn ?? default(DateTime),
                MdeErfassungPauseDauer = posRef.Parent.MdeErfassungPauseDauer ?? default(decimal),
                MdeErfassungPauseEnde = posRef.Parent.MdeErfassungPauseEnde ?? default(DateTime),

                MengeBasisMax = posRef.Parent.MengeBasisMax ?? default(decimal),
                MengeBasisMin = posRef.Parent.MengeBasisMin ?? default(decimal),

                VorPosID = posRef.VorPosID ?? default(int),
                MengeFaktor = posRef.Parent.MengeFaktor ?? 0m,
                StuecklistenTyp = posRef.Parent.StuecklistenTyp ?? 0,

                ReferenzBelID = posRef.ReferenzBelID ?? 0,
                Referenznummer = posRef.Referenznummer,
                ReferenzTyp = posRef.ReferenzTyp,

                ScanValue = posRef.Parent.ScanValue,
                SperrStatus = posRef.Parent.SperrStatus,

                MitPaletten = hatRVB,
            };

            // Parameters are merged into the new row's dictionary and overwrite equal keys;
            // nothing is copied if either dictionary is null.
            CopyParameters(posRef.Parameters, erfPos.Parameters);

            posRef.Chargen.ForEach(c => erfPos.Chargen.Add(c));

            // The display text lists each batch with its quantity formatted to MengeBasisNKS
            // decimals, following the current culture. Example: batch "A" with 2.5 and two
            // decimals gives "A (2.50)", and a null quantity shows as 0.
            erfPos.ChargenShow = string.Join(", ", posRef.Chargen.Select(b => b.Charge + " (" + (b.Menge ?? 0).ToString($"N{posRef.Parent.MengeBasisNKS}") + ")"));

            posRef.Serien.ForEach(s => erfPos.Serien.Add(s));

            // Serial numbers are joined with ", " the same way, without quantities.
            erfPos.SeriennummernShow = string.Join(", ", posRef.Serien.Select(b => b.Seriennummer));

            // Pallet data is taken only when pallets are enabled and at least one exists. The
            // first pallet supplies Versandeinheit, Belegjahr and StID for the row.
            if (hatRVB && posRef.Paletten.Any())
            {
                posRef.Paletten.ForEach(p => erfPos.Paletten.Add(p));

                erfPos.Versandeinheit = ConversionHelper.ToString(posRef.Paletten[0].Versandeinheit);
                erfPos.Belegjahr = posRef.Paletten[0].Belegjahr;
                erfPos.StID = posRef.Paletten[0].StID;
                // The pallet ID is read from abaPaletten by client, year and shipping unit of the
                // first pallet. The readuncommitted hint means rows written by open transactions
                // are read too.
                erfPos.PaletteID = GenericDeviceDapper.ExecuteScalar<int>(mandant.MainDevice,
                    @"select PalID from abaPaletten with (readuncommitted) where Mandant = @Mandant and Belegjahr = @Belegjahr and Versandeinheit = @Versandeinheit",
                    new { Mandant = mandant.Id, posRef.Paletten[0].Versandeinheit, posRef.Paletten[0].Belegjahr });
            }

            return erfPos;
        }

        /// <summary>
        /// Fills display-only fields of the capture container: the variant text (also kept on
        /// pos.Variante), the short names of the storage location and of the origin location, and
        /// the pallet flag. Each call creates a new WawiMethods instance for the client.
        /// </summary>
        internal static void SetDataContainerDetails(Mandant mandant, BelegErfassungPosition pos, DataContainer erfPosContainer)
        {
            var wm = new WawiMethods(mandant.MainDevice, mandant.Id, mandant.PropertyManager);
            pos.Variante = wm.GetArtikelVariantenText(pos.AuspraegungID, ArtikelVariantenTextType.Default, pos.Artikelnummer);

            erfPosContainer["POS_Variante"] = pos.Variante;
            erfPosContainer["POS_LagerPlatzIDMatchcode"] = LagerData.LagerplatzToKurzbezeichnung(mandant, pos.LagerplatzID);
            erfPosContainer["POS_HerkunftsLPKennungMatchcode"] = LagerData.LagerplatzToKurzbezeichnung(mandant, pos.HerkunftsLPKennung);

            erfPosContainer["POS_MitPaletten"] = pos.MitPaletten;
        }

        internal static void SetPositionDetails(Mandant mandant, BelegErfassungPosition pos)
        {
            // A blank article number leaves ArtikelItem untouched instead of failing.
            if (string.IsNullOrWhiteSpace(pos.Artikelnummer)) return;

            // Loads the article through the main device's current connection and transaction. A
            // null result raises OfficeLineException 25020, so ArtikelItem is never set to null
            // here.
            var artikelItem = ArtikelData.Get(mandant.MainDevice.RealConnection(),
                    mandant.MainDevice.RealTransaction(), mandant.Id, pos.Artikelnummer, true)
                ?? throw new OfficeLineException(25020, $"Artikel {pos.Artikelnummer} kann nicht geladen werden.");

            pos.ArtikelItem = artikelItem;
        }

        /// <summary>
        /// Reverse of GetBelegErfassungPositionFromReferenzPosition: writes a capture row back onto
        /// a reference and attaches the reference to parent. The parent receives the article, unit,
        /// price, flag, timing and layout values, and its own Menge, MengeBasis and
        /// MengeVerarbeitet are overwritten with the row's values as well.
        /// </summary>
        internal static void SetPositionsPropertysFromErfassungPosition(BelegErfassungPosition erfPos, MdeBelegPositionReferenz posRef, MdeBelegPosition parent)
        {
            posRef.AenderungsNr = erfPos.AenderungsNr;
            posRef.Mandant = erfPos.Mandant;
            posRef.MachineID = erfPos.MachineID;
            posRef.SessionID = erfPos.SessionID;
            posRef.MdeBelID = erfPos.MdeBelID;
            posRef.MdeBelPosID = erfPos.MdeBelPosID;

            posRef.Referenznummer = erfPos.Referenznummer;
            posRef.ReferenzTyp = erfPos.ReferenzTyp;
            posRef.ReferenzBelID = erfPos.ReferenzBelID;
            posRef.ReferenzBelPosID = erfPos.ReferenzBelPosID;
            posRef.ReferenzBelPosStID = erfPos.ReferenzBelPosStID;
            posRef.BelegnummerELBELOR = erfPos.BelegnummerELBELOR;
            posRef.BelIdELBELOR = erfPos.BelIdELBELOR;
            posRef.BelPosIdELBELOR = erfPos.BelPosIdELBELOR;

            posRef.IstVerarbeitet = erfPos.IstVerarbeitet;
            posRef.Kostenstelle = erfPos.Kostenstelle;
            posRef.Kostentraeger = erfPos.Kostentraeger;
            // A date that fails DateTimeHelper.IsValidDate is stored as null. The same rule
            // applies to the parent's delivery date and capture times below.
            posRef.Liefertermin = DateTimeHelper.IsValidDate(erfPos.Liefertermin) ? erfPos.Liefertermin : (DateTime?)null;

            posRef.Menge = erfPos.Menge;

            posRef.MengeBasis = erfPos.MengeBasis;

            posRef.MengeVerarbeitet = erfPos.MengeVerarbeitet;

            // Parent must be assigned before the following lines, which write through
            // posRef.Parent.
            posRef.Parent = parent;

            posRef.Parent.AenderungsNr = erfPos.AenderungsNr;
            posRef.Parent.Mandant = erfPos.Mandant;
            posRef.Parent.MachineID = erfPos.MachineID;
            posRef.Parent.SessionID = erfPos.SessionID;
            posRef.Parent.MdeBelID = erfPos.MdeBelID;
            posRef.Parent.MdeBelPosID = erfPos.MdeBelPosID;

            posRef.Parent.ArtikelItem = erfPos.ArtikelItem;
            posRef.Parent.Artikelnummer = erfPos.Artikelnummer;
            posRef.Parent.AuspraegungID = erfPos.AuspraegungID;
            posRef.Parent.EANNummer = erfPos.EANNummer;
            posRef.Parent.Bezeichnung1 = erfPos.Bezeichnung1;
            posRef.Parent.Bezeichnung2 = erfPos.Bezeichnung2;

            posRef.Parent.Menge = erfPos.Menge;
            posRef.Parent.MengeNKS = erfPos.MengeNKS;
            posRef.Parent.MengeUmrechnung = erfPos.MengeUmrechnung;

            posRef.Parent.MengeBasis = erfPos.MengeBasis;
            posRef.Parent.MengeBasiseinheit = erfPos.MengeBasiseinheit;
            posRef.Parent.MengeBasisNKS = erfPos.MengeBasisNKS;

            posRef.Parent.MengeVerarbeitet = erfPos.MengeVerarbeitet;
            posRef.Parent.Mengeneinheit = erfPos.Mengeneinheit;
            // The short value is cast back to the enum without a range check, the reverse of the
            // short cast in the builder.
            posRef.Parent.MengeArt = (ArtikelMengenart)erfPos.MengeArt;

            posRef.Parent.Einzelpreis = erfPos.Einzelpreis;
            posRef.Parent.Gesamtpreis = erfPos.Gesamtpreis;
            posRef.Parent.Rabatt = erfPos.Rabatt;
            posRef.Parent.Rabattbetrag = erfPos.Rabattbetrag;

            posRef.Parent.Nachweispflicht = erfPos.Nachweispflicht;
            posRef.Parent.Chargenpflicht = erfPos.Chargenpflicht;

            posRef.Parent.SollbelegBelPosId = erfPos.SollbelegBelPosId;
            posRef.Parent.LagerPlatzID = erfPos.LagerplatzID;
            posRef.Parent.HerkunftsLPKennung = erfPos.HerkunftsLPKennung;

            posRef.Parent.Liefertermin = DateTimeHelper.IsValidDate(erfPos.Liefertermin) ? erfPos.Liefertermin : (DateTime?)null;
            posRef.Parent.MdeFehler = erfPos.MdeFehler;
            posRef.Parent.MdeWarnungen = erfPos.MdeWarnungen;
            posRef.Parent.PosIndex = erfPos.PosIndex;
            posRef.Parent.PosType = erfPos.PosType;
            posRef.Parent.MengeBasiseinheit = erfPos.MengeBasiseinheit;
            posRef.Parent.BearbeitetVon = erfPos.BearbeitetVon;
            posRef.Parent.FarbeIDHex = erfPos.FarbeIDHex;
            posRef.Parent.InBearbeitung = erfPos.InBearbeitung;
            posRef.Parent.Memo = erfPos.Memo;
            posRef.Parent.MdeErfassungBeginn = DateTimeHelper.IsValidDate(erfPos.MdeErfassungBeginn) ? (DateTime?)erfPos.MdeErfassungBeginn : (DateTime?)null;
            posRef.Parent.MdeErfassungEnde = DateTimeHelper.IsValidDate(erfPos.MdeErfassungEnde) ? (DateTime?)erfPos.MdeErfassungEnde : (DateTime?)null;
            posRef.Parent.MdeErfassungDauer = erfPos.MdeErfassungDauer;
            posRef.Parent.MdeErfassungPauseBeginn = DateTimeHelper.IsValidDate(erfPos.MdeErfassungPauseBeginn) ? (DateTime?)erfPos.MdeErfassungPauseBeginn : (DateTime?)null;
            posRef.Parent.MdeErfassungPauseEnde = DateTimeHelper.IsValidDate(erfPos.MdeErfassungPauseEnde) ? (DateTime?)erfPos.MdeErfassungPauseEnde : (DateTime?)null;
            posRef.Parent.MdeErfassungPauseDauer = erfPos.MdeErfassungPauseDauer;
            posRef.Parent.MengeBasisMax = erfPos.MengeBasisMax;
            posRef.Parent.MengeBasisMin = erfPos.MengeBasisMin;

            posRef.VorPosID = erfPos.VorPosID;

            posRef.Parent.MengeFaktor = erfPos.MengeFaktor;
            posRef.Parent.StuecklistenTyp = erfPos.StuecklistenTyp;

            posRef.Parent.ScanValue = erfPos.ScanValue;
            posRef.Parent.SperrStatus = erfPos.SperrStatus;

            // Batches and serials are replaced, not merged, so the reference ends up with exactly
            // the row's entries. Parameters, by contrast, are merged, so keys that exist only on
            // the reference remain.
            posRef.Chargen.Clear();
            erfPos.Chargen.ForEach(c => posRef.Chargen.Add(c));

            posRef.Serien.Clear();
            erfPos.Serien.ForEach(s => posRef.Serien.Add(s));

            CopyParameters(erfPos.Parameters, posRef.Parameters);

            // This must run before the pallet block below, which indexes posRef.Paletten[0]. When
            // the row has pallets, this call leaves at least one entry there.
            ErfPosRefPalettenToRefPos(erfPos, posRef);
            if (!posRef.Parameters.ContainsKey("PaletteID")) posRef.Parameters.Add("PaletteID", "0");
            // The key is ensured first and then overwritten, so the final value is always the
            // row's PaletteID.
            posRef.Parameters["PaletteID"] = erfPos.PaletteID;

            if (erfPos.MitPaletten && erfPos.Paletten.Count > 0)
            {
                // A shipping unit that does not parse as long becomes 0, since TryParse sets v to
                // 0 on failure.
                _ = long.TryParse(erfPos.Versandeinheit, out long v);
                posRef.Paletten[0].Versandeinheit = v;

                posRef.Paletten[0].Belegjahr = erfPos.Belegjahr;
                posRef.Paletten[0].StID = erfPos.StID;
            }
        }

        /// <summary>
        /// Rebuilds the reference's pallet list from the row. Because the list is cleared first, a
        /// match below is found only when the row itself has several pallets with the same shipping
        /// unit, year and StID. Those later duplicates then update the measures and weights of the
        /// first one instead of being added.
        /// </summary>
        internal static void ErfPosRefPalettenToRefPos(BelegErfassungPosition erfPos, MdeBelegPositionReferenz posRef)
        {
            posRef.Paletten.Clear();
            erfPos.Paletten.ForEach(p =>
            {
                var pal = posRef.Paletten.FirstOrDefault(i => i.Versandeinheit == p.Versandeinheit && i.Belegjahr == p.Belegjahr && i.StID == p.StID);
                if (pal == null)
                {
                    posRef.Paletten.Add(p);
                    pal = posRef.Paletten[posRef.Paletten.Count - 1];
                }
                else
                {
                    pal.AnzahlIEKartonProLage = p.AnzahlIEKartonProLage;
                    pal.AnzahlLagen = p.AnzahlLagen;
                    pal.Breite = p.Breite;
                    pal.Hoehe = p.Hoehe;
                    pal.Bruttogewicht = p.Bruttogewicht;
                    pal.Nettogewicht = p.Nettogewicht;
                    pal.Taragewicht = p.Taragewicht;
                    pal.GescanntMitBelegJahr = p.GescanntMitBelegJahr;
                    pal.GescanntMitVersandeinheit = p.GescanntMitVersandeinheit;
                }

                // A pallet quantity of 0 or null is replaced by the reference's quantity, and the
                // same applies to MengeBasis. Example: pallet Menge null with posRef.Menge 12
                // gives 12, while pallet Menge 5 stays 5.
                pal.Menge = (p.Menge ?? 0) != 0 ? p.Menge : posRef.Menge;
                pal.MengeBasis = (p.MengeBasis ?? 0) != 0 ? p.MengeBasis : posRef.MengeBasis;
            });
        }

        /// <summary>
        /// Works as an upsert: every source key is added or overwritten in the destination, and
        /// keys only in the destination stay. A null dictionary on either side makes it a no-op.
        /// </summary>
        private static void CopyParameters(Dictionary<string, object> sourceParameter, Dictionary<string, object> destinationParameter)
        {
            //Copy parameters
            if (sourceParameter != null && destinationParameter != null)
            {
                foreach (var parameter in sourceParameter)
                {
                    if (!(destinationParameter.ContainsKey(parameter.Key))) destinationParameter.Add(parameter.Key, parameter.Value);
                    else destinationParameter[parameter.Key] = parameter.Value;
                }
            }
        }

        /// <summary>
        /// Entfernt die Referenz posRef aus position.Referenzen. wenn keine Referenzen mehr vorhanden sind, wird position per removePosition entfernt.
        /// </summary>
        private static void RemoveReferenceAndPrune(MdeBelegPosition position, MdeBelegPositionReferenz posRef, Action removePosition)
        {
            // A null position or reference list leaves everything as it is.
            if (position?.Referenzen == null) return;

            var refToRemove = GetMdeBelegPositionReferenz(position, posRef);
            // If no matching reference is found the list is unchanged, yet the position is still
            // removed when that list is already empty.
            if (refToRemove != null) position.Referenzen.Remove(refToRemove);

            if (position.Referenzen.Count == 0) removePosition();
        }

        /// <summary>
        /// Scans from the end and returns the last matching index, or -1 for no match or an empty
        /// list.
        /// </summary>
        private static int FindLastIndex<T>(IList<T> list, Predicate<T> predicate)
        {
            for (int i = list.Count - 1; i >= 0; i--) if (predicate(list[i])) return i;
            return -1;
        }

        /// <summary>
        /// One queued deletion: a null MissingRef means the whole position is to be removed,
        /// otherwise only that reference.
        /// </summary>
        private readonly struct DeletedEntry
        {
            public readonly MdeBelegPosition Position;
            public readonly MdeBelegPositionReferenz MissingRef;
            public DeletedEntry(MdeBelegPosition position, MdeBelegPositionReferenz missingRef)
            {
                Position = position;
                MissingRef = missingRef;
            }
        }

        /// <summary>
        /// Value key for the lookup map; equality needs both IDs to match.
        /// </summary>
        private readonly struct PosKey : IEquatable<PosKey>
        {
            public readonly int BelPosId;
            public readonly int BelPosStId;
            public PosKey(int belPosId, int belPosStId)
            {
                BelPosId = belPosId;
                BelPosStId = belPosStId;
            }

            public bool Equals(PosKey other) => BelPosId == other.BelPosId && BelPosStId == other.BelPosStId;
            public override bool Equals(object obj) => obj is PosKey other && Equals(other);
            /// <summary>
            /// Combines the IDs by multiplying the first by 397 and XOR-ing the second. Example:
            /// (5,2) gives 1985 XOR 2 = 1987. Overflow wraps unless checked arithmetic is enabled.
            /// </summary>
            public override int GetHashCode() => (BelPosId * 397) ^ BelPosStId;
        }

        /// <summary>
        /// Hilfsmethode zur Ermittlung der selben &lt;MdeBelegPositionReferenz&gt; der anderen Objekte
        /// </summary>
        /// <param name="mdePos">&lt;MdeBelegPosition&gt; aus der ein spezifische &lt;MdeBelegPositionReferenz&gt; abgerufen werden soll.</param>
        /// <param name="posRef">&lt;MdeBelegPositionReferenz&gt; nach der gesucht werden soll.</param>
        /// <returns>&lt;MdeBelegPositionReferenz&gt; aus der Position mit derselben Referenz, sonst null.</returns>
        private static MdeBelegPositionReferenz GetMdeBelegPositionReferenz(MdeBelegPosition mdePos, MdeBelegPositionReferenz posRef)
        {
            // Matches on both ReferenzBelPosID and ReferenzBelPosStID and returns the first hit. A
            // null posRef or a null or empty list yields null, and mdePos itself must not be null.
            return (posRef == null || !(mdePos.Referenzen?.Any()).GetValueOrDefault()) ? null : mdePos.Referenzen.FirstOrDefault(b => b.ReferenzBelPosID == posRef.ReferenzBelPosID && b.ReferenzBelPosStID == posRef.ReferenzBelPosStID);
        }
    }
}
