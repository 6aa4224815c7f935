/*
 * Links captured parcels to document positions, bill-of-material lines, storage bookings and
 * production feedback. Each GetCollies overload loads the stored parcels once per object into its
 * GARRITIX properties and then always returns that same cached list. AddCollis appends new parcels
 * to it, SyncColliFields derives position user fields from it, and SaveCollis inserts the entries
 * with ID 0. AddCollis and GetCollies key the cache by new handles, and SaveCollis writes the
 * final handles into each entry just before inserting it.
 */
using Renlarex.Core.Data;
using System;
using System.Collections.Generic;
using Renlarex.OfficeLine.Engine;
using belnetor.Mde;
using belnetor.Mde.Colli;
using belnetor.Sage100.Integration.Lager;
using System.Linq;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Core.Tools;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Mde
{
    /// <summary>
    /// Attaches scanned parcels to documents, bill-of-material lines, storage bookings and
    /// production feedback, caches them on each object's GARRITIX properties and writes new ones in the
    /// current transaction.
    /// </summary>
    public class ColliManager
    {
        /// <summary>
        /// GARRITIX property key under which each object keeps its cached parcel list; the first
        /// GetCollies call fills it from the database.
        /// </summary>
        private const string ColliMdeNextGarritixProperty = "belnetorMdeNextColli";
        /// <summary>
        /// Supplies the client ID, connection and transaction for every load and insert.
        /// </summary>
        private readonly Mandant _mandant;

        public ColliManager(Mandant mandant)
        {
            this._mandant = mandant;
        }

        public void AddCollis(MdeBelegPositionReferenz posRef, BelegPosition belegPosition)
        {
            // Without incoming parcels the cache is not even loaded.
            if(posRef.Collis.Any())
            {
                var collis = GetCollies(belegPosition);
                // Only parcels without a bill-of-material line reference belong to the position;
                // the others are handled by the bill-of-material overload.
                posRef.Collis.Where(b => b.ReferenzBelPosStID == 0).ForEach(
                    b =>
                    {
                        var itm = GetNewCollItem(b).ToColliItemAbf();

                        // These new handles are provisional; SaveCollis overwrites BelID, BelPosID
                        // and BelPosStID with the final handles before the insert.
                        itm.BelID = belegPosition.Parent.HandleNew;
                        itm.BelPosID = belegPosition.HandleNew;
                        itm.BelPosStID = 0;

                        collis.Add(itm);
                    }
                );
            }
        }

        public void AddCollis(MdeBelegPositionReferenz posRef, BelegStueckliste belStck)
        {
            if (posRef.Collis.Any())
            {
                var collis = GetCollies(belStck);
                // The complement of the position overload: only parcels that reference a
                // bill-of-material line.
                posRef.Collis.Where(b => b.ReferenzBelPosStID != 0).ForEach(
                    b =>
                    {
                        var itm = GetNewCollItem(b).ToColliItemAbf();

                        // The document handle is two levels up, since the line's parent is the
                        // position.
                        itm.BelID = belStck.Parent.Parent.HandleNew;
                        itm.BelPosID = belStck.Parent.HandleNew;
                        itm.BelPosStID = belStck.HandleNew;

                        collis.Add(itm);
                    }
                );
            }
        }

        public void AddCollis(MdeBelegPositionReferenz posRef, LagerplatzBuchungContainer buchung)
        {
            if (posRef.Collis.Any())
            {
                var collis = GetCollies(buchung);
                // Storage bookings take every parcel, whatever its bill-of-material reference.
                posRef.Collis.ForEach(
                    b =>
                    {
                        var itm = GetNewCollItem(b).ToColliItemLager();

                        // Provisional; SaveCollis replaces it with BuchungsHandle.
                        itm.BuchungsID = buchung.BuchungsHandleNew;
                        
                        collis.Add(itm);
                    }
                );
            }
        }

        public void AddCollis(MdeBelegPositionReferenz posRef, Rueckmeldung rueckmeldung)
        {
            if (posRef.Collis.Any())
            {
                var collis = GetCollies(rueckmeldung);
                posRef.Collis.ForEach(
                    b =>
                    {
                        var itm = GetNewCollItem(b).ToColliItemPps();

                        // Production feedback uses the same handles here as at save time, so
                        // SaveCollis rewrites identical values.
                        itm.BelID = rueckmeldung.BelegHandle;
                        itm.RueckmeldungID = rueckmeldung.RueckmeldungsHandle;

                        collis.Add(itm);
                    }
                );
            }
        }

        /// <summary>
        /// Synchronisiert relevante COLLI-Felder
        /// </summary>
        /// <param name="beleg">Beleg welcher Positionen mit Menge > ist</param>
        public void SyncColliFields(Beleg beleg)
        {
            // Positions with zero base quantity are skipped, the same filter SaveCollis(Beleg)
            // applies.
            foreach (var pos in beleg.Positionen.Where(b => b.MengeBasis != 0)) 
            {
                var artikel = pos.ArtikelItem(_mandant);

                // Read before the USER_MengeVP check; only the value 2 makes the packaging
                // quantity follow the parcel count.
                short mengeArtColli = artikel.UserDefinedFields["USER_MengeArtColli"].Value.ToInt16();
                var collis = GetCollies(pos);

                // The count is written only when parcels exist, so a position without parcels
                // keeps its previous value.
                if (pos.UserProperties.Contains("USER_ColliAnzahl") && collis.Count > 0)
                    pos.SetUserDefinedProperty("USER_ColliAnzahl", collis.Count);

                if (pos.UserProperties.Contains("USER_ColliUmrechnung"))
                {
                    var userColliUmrechnung = artikel.UserDefinedFields["USER_ColliUmrechnung"].Value.ToDecimal();

                    // The average parcel quantity replaces the article's default, e.g. parcels of
                    // 10, 12 and 14 give 36 / 3 = 12; a parcel without quantity adds 0 but still
                    // counts in the divisor.
                    if (collis.Any())
                        userColliUmrechnung = collis.Sum(b => b.Menge.GetValueOrDefault()) / collis.Count;

                    pos.SetUserDefinedProperty("USER_ColliUmrechnung", userColliUmrechnung);
                }

                if (!pos.UserProperties.Contains("USER_MengeVP"))
                    continue;

                // When the flag is 2 the parcel count becomes the packaging quantity; for any
                // other value the position quantities are recalculated instead.
                if (mengeArtColli != 0 && mengeArtColli == 2)
                    pos.SetUserDefinedProperty("USER_MengeVP", collis.Count);
                else pos.RecalcMenge(_mandant, true, true);


            }
        }

        public void SaveCollis(Beleg beleg)
        {
            // Bill-of-material lines are saved through the position overload's recursion.
            foreach (var pos in beleg.Positionen.Where(b => b.MengeBasis != 0))
                SaveCollis(pos);
        }


        public void SaveCollis(LagerplatzBuchungContainer buchung)
        {
            var collis = GetCollies(buchung);
            // Only entries with ID 0, i.e. not loaded from the database, are inserted.
            collis.Where(b => b.ID == 0).ForEach(
                b =>
                {
                    // The final booking handle replaces the provisional BuchungsHandleNew set in
                    // AddCollis.
                    b.BuchungsID = buchung.BuchungsHandle;
                    ColliDataLager.Insert(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), b);
                });

        }

        public void SaveCollis(Rueckmeldung rueckmeldung)
        {
            var collis = GetCollies(rueckmeldung);
            collis.Where(b => b.ID == 0).ForEach(
                b =>
                {
                    b.BelID = rueckmeldung.BelegHandle;
                    b.RueckmeldungID = rueckmeldung.RueckmeldungsHandle;

                    ColliDataPps.Insert(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), b);

                });

        }

        /// <summary>
        /// Saves the position's own parcels, then descends into its bill-of-material lines.
        /// </summary>
        private void SaveCollis(BelegPosition belegPosition)
        {
            var collis = GetCollies(belegPosition);
            collis.Where(b => b.ID == 0).ForEach(
                b =>
                {
                    b.BelID = belegPosition.Parent.Handle;
                    b.BelPosID = belegPosition.Handle;
                    b.BelPosStID = 0;

                    // The capture type is passed as short, the same way GetCollies loads, so save
                    // and load address the same kind of parcel.
                    ColliDataAbf.Insert(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), b, (short)belegPosition.Erfassungsart);

                });

            // Only Baukasten bills of material have their lines saved here.
            if (belegPosition.Stuecklistentyp == Stuecklistentyp.Baukasten)
            {
                foreach (var belStck in belegPosition.Stueckliste)
                    SaveCollis(belStck);
            }
        }


        private void SaveCollis(BelegStueckliste belStck)
        {
            var collis = GetCollies(belStck);
            collis.Where(b => b.ID == 0).ForEach(
                b =>
                {
                    // Document, position and line handles are taken from the line's ancestry,
                    // mirroring AddCollis but with final handles.
                    b.BelID = belStck.Parent.Parent.Handle;
                    b.BelPosID = belStck.Parent.Handle;
                    b.BelPosStID = belStck.Handle;

                    ColliDataAbf.Insert(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), b, (short)belStck.Parent.Erfassungsart);
                });

            // Nested Baukasten lines recurse through Stuecklisten, so any depth is covered.
            if (belStck.Stuecklistentyp == Stuecklistentyp.Baukasten)
            {
                foreach (var itm in belStck.Stuecklisten)
                    SaveCollis(itm);
            }


        }

        /// <summary>
        /// Copies the captured parcel data; the reference's ReferenzColliID becomes ColliID, and
        /// the owner handles are filled in by each caller after conversion.
        /// </summary>
        private ColliItem GetNewCollItem(MdeBelegPositionReferenzColli posRefColli)
        {
            return new ColliItem
                  {
                      Mandant = posRefColli.Mandant,
                      ColliID = posRefColli.ReferenzColliID,
                      Menge = posRefColli.Menge,
                      Charge = posRefColli.Charge,
                      Seriennummer = posRefColli.Seriennummer,
                      Versandeinheit = posRefColli.Versandeinheit,
                      Belegjahr = posRefColli.Belegjahr,
                      StID = posRefColli.StID,
                      GRAI = posRefColli.GRAI
              };

        }

        public List<ColliItemAbf> GetCollies(BelegPosition belegPosition)
        {
            // First call per object reads from the database; later calls return the cached list,
            // so database changes made meanwhile are not seen. BelPosStID 0 selects the position's
            // own parcels.
            if (!belegPosition.GARRITIXProperties.ExistParameter(ColliMdeNextGarritixProperty))
                belegPosition.GARRITIXProperties.ObjectValues[ColliMdeNextGarritixProperty] =
                    ColliDataAbf.Get(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _mandant.Id, belegPosition.Parent.HandleNew, belegPosition.HandleNew, 0, (short)belegPosition.Erfassungsart);

            // The as cast yields null if something of another type was stored under this key.
            return belegPosition.GARRITIXProperties.ObjectValues[ColliMdeNextGarritixProperty] as List<ColliItemAbf>;

        }

        public List<ColliItemAbf> GetCollies(BelegStueckliste belStck)
        {
            if (!belStck.GARRITIXProperties.ExistParameter(ColliMdeNextGarritixProperty))
                belStck.GARRITIXProperties.ObjectValues[ColliMdeNextGarritixProperty] =
                    ColliDataAbf.Get(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _mandant.Id, belStck.Parent.Parent.HandleNew, belStck.Parent.HandleNew, belStck.HandleNew, (short)belStck.Parent.Erfassungsart);

            return belStck.GARRITIXProperties.ObjectValues[ColliMdeNextGarritixProperty] as List<ColliItemAbf>;

        }

        public List<ColliItemLager> GetCollies(LagerplatzBuchungContainer buchung)
        {
            if (!buchung.GarritixProperties.ExistParameter(ColliMdeNextGarritixProperty))
                buchung.GarritixProperties.ObjectValues[ColliMdeNextGarritixProperty] =
                    ColliDataLager.Get(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _mandant.Id, buchung.BuchungsHandleNew);

            // Callers modify this returned list directly; it is the same instance SaveCollis later
            // walks.
            return buchung.GarritixProperties.ObjectValues[ColliMdeNextGarritixProperty] as List<ColliItemLager>;

        }


        public List<ColliItemPps> GetCollies(Rueckmeldung rueckmeldung)
        {
            // Feedback parcels are keyed by RueckmeldungsHandle only, with no separate new handle.
            if (!rueckmeldung.GarritixProperties.ExistParameter(ColliMdeNextGarritixProperty))
                rueckmeldung.GarritixProperties.ObjectValues[ColliMdeNextGarritixProperty] = ColliDataPps.Get(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _mandant.Id, rueckmeldung.RueckmeldungsHandle);
            return rueckmeldung.GarritixProperties.ObjectValues[ColliMdeNextGarritixProperty] as List<ColliItemPps>;

        }

        /// <summary>
        /// Averages quantity over stored and incoming parcels, rounded to four decimals; e.g.
        /// stored 5 and 7 plus incoming 9 give 21 / 3 = 7. All incoming parcels count, whatever
        /// their bill-of-material reference.
        /// </summary>
        public decimal GetUmrechnungsfaktorCollies(BelegPosition belPos, MdeBelegPositionReferenz posRef)
        {
            var collisAbf = GetCollies(belPos);

            var nenner = collisAbf.Sum(b => b.Menge.GetValueOrDefault()) + posRef.Collis.Sum(b => b.Menge.GetValueOrDefault());
            var cnt = collisAbf.Count + posRef.Collis.Count;

            // With no parcels at all the factor is 0 rather than a division by zero.
            if (cnt == 0)
                return 0;

            return Math.Round(nenner / cnt, 4);
        }
    }
}
