/*
 * Keeps the pallet data of a storage-place booking in the booking's
 * GarritixProperties.ObjectValues, so all calls during one booking share the same objects. The
 * store holds the pallet collection with a cloned snapshot of its loaded state and a list of
 * pallet-position references with its own snapshot. It also holds a PalettenManager. GetPaletten
 * fills the collection lazily, either empty for a booking without a handle or loaded by
 * BuchungsHandle. Add, Remove and Insert all go through GetPaletten, so Insert writes the cached,
 * edited collection. GetBestand and GetLagerbewegungen are independent read queries.
 */
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegBasic.RealtimeData;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten
{
    public static class PalettenDataLager
    {
        /// <summary>
        /// Merges into the cached entry with the same CollectionKey, so adding a pallet that is
        /// already present does not create a second entry.
        /// </summary>
        public static void AddPalette(Mandant man, PaletteItem palette, LagerplatzBuchung buchung)
        {
            var paletten = GetPaletten(man, buchung);
            if (paletten.Contains(palette.CollectionKey))
            {
                paletten[palette.CollectionKey].Merge(palette);
            }
            else
            {
                paletten.Add(palette);
            }
        }

        public static void RemovePalette(Mandant man, PaletteItem palette, LagerplatzBuchung buchung)
        {
            var paletten = GetPaletten(man, buchung);
            // After extracting, MeldungsText lists the keys that remain. For example, remaining
            // keys A and B give "Versandeinheit(en): A, B", and an empty collection leaves just
            // "Versandeinheit(en): ".
            paletten.Extract(palette);
            buchung.MeldungsText = "Versandeinheit(en): " + string.Join(", ", paletten.Select(p => p.CollectionKey));
        }

        /// <summary>
        /// The collection is cached in the booking's GarritixProperties, so every caller gets the same
        /// instance and changes are kept until Insert.
        /// </summary>
        public static PaletteItemCollection GetPaletten(Mandant man, LagerplatzBuchung buchung)
        {
            if (buchung.GarritixProperties.ExistParameter("belnetorPaletteItemCollection"))
                return (PaletteItemCollection)buchung.GarritixProperties.ObjectValues["belnetorPaletteItemCollection"];

            // A BuchungsHandle of 0 gets an empty collection without a database read; any other
            // handle loads the stored pallets of that booking.
            buchung.GarritixProperties.ObjectValues["belnetorPaletteItemCollection"] =
                (buchung.BuchungsHandle == 0) ? new PaletteItemCollection()
                : PaletteDataLager.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, buchung.BuchungsHandle);

            // original Daten speichern für UnitOfWork
            buchung.GarritixProperties.ObjectValues["belnetorPaletteItemCollectionLoaded"] = ((PaletteItemCollection)buchung.GarritixProperties.ObjectValues["belnetorPaletteItemCollection"]).Clone();
            return (PaletteItemCollection)buchung.GarritixProperties.ObjectValues["belnetorPaletteItemCollection"];
        }

        public static List<PalPosReferenceItem> GetPalPosReferences(Mandant man, LagerplatzBuchung buchung)
        {
            // The reference list is built from the pallet collection only on the first call and is
            // not rebuilt afterwards. Pallets added or removed later are not reflected in it.
            if (!buchung.GarritixProperties.ExistParameter("abaPalPosRefItems"))
            {
                var pals = GetPaletten(man, buchung);
                var list = pals.ToPalPosReferences();

                // Original Daten speichern für UnitOfWork 
                buchung.GarritixProperties.ObjectValues["abaPalPosRefItems"] = list;
                // The snapshot clones each item, so edits to the working list's items do not alter
                // the loaded state.
                buchung.GarritixProperties.ObjectValues["abaPalPosRefItemsLoaded"] = list.Select(x => x.Clone()).ToList();
            }
            return (List<PalPosReferenceItem>)buchung.GarritixProperties.ObjectValues["abaPalPosRefItems"];
        }

        public static void AddPalPosReference(Mandant man, PalPosReferenceItem palPosReference, LagerplatzBuchung buchung)
        {
            var list = GetPalPosReferences(man, buchung);
            // Appends to the cached list without checking for an existing equal reference.
            list.Add(palPosReference);
        }

        public static PalettenManager GetPalettenManager(Mandant man, LagerplatzBuchung lagerbuchung)
        {
            // The manager is created once per booking with a default BehaviorConfig and the
            // employee number looked up from the current user's name.
            if (!lagerbuchung.GarritixProperties.ExistParameter("belnetorPalettenManagerNew"))
                lagerbuchung.GarritixProperties.ObjectValues["belnetorPalettenManagerNew"] =
                    new PalettenManager(man, new BehaviorConfig(), man.GetMitarbeiternummer(man.Benutzer.Name));

            // The as-cast yields null if something other than a PalettenManager was stored under
            // this key.
            var palMgr = lagerbuchung.GarritixProperties.ObjectValues["belnetorPalettenManagerNew"] as PalettenManager;
            return palMgr;
        }

        public static void SetPalettenManager(LagerplatzBuchung lagerbuchung, PalettenManager palMgr)
        {
            // Replaces any cached manager. A null argument throws ArgumentNullException, naming
            // "PalettenManager" as the parameter.
            lagerbuchung.GarritixProperties.ObjectValues["belnetorPalettenManagerNew"] = palMgr ?? throw new System.ArgumentNullException(nameof(PalettenManager));
        }

        public static void Insert(Mandant man, LagerplatzBuchung lagerbuchung)
        {
            // If nothing was cached yet, GetPaletten loads or creates the collection first, so
            // Insert also works without earlier Add or Remove calls.
            var paletten = GetPaletten(man, lagerbuchung);
            PaletteDataLager.Insert(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, lagerbuchung.BuchungsHandle, paletten);
        }

        public static void Delete(Mandant man, int buchungsHandle)
        {
            PaletteDataLager.Delete(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, buchungsHandle);
        }

        /// <summary>
        /// Returns distinct keys of in-stock pallets (IstInBestand = -1) holding the given article
        /// and variant, optionally restricted to places and charges.
        /// </summary>
        public static IEnumerable<PaletteKey> GetBestand(Mandant man, string artikelnummer, int auspraegungId, int[] platzIds, string[] chargen = null)
        {
            string sql = @"SELECT DISTINCT abaPaletten.Versandeinheit, abaPaletten.Belegjahr FROM abaPaletten WITH(ReadUncommitted) " +
                " INNER JOIN abaPalettenPos WITH(ReadUncommitted)  " +
                " ON abaPaletten.Mandant = abaPalettenPos.Mandant  " +
                " AND abaPaletten.Versandeinheit = abaPalettenPos.Versandeinheit  " +
                " AND abaPaletten.Belegjahr = abaPalettenPos.Belegjahr";
            // The charge join is added whenever chargen is not null, even if it is empty. An empty
            // array keeps the join but adds no Charge filter, so only pallets whose position has
            // at least one charge row match.
            if (chargen != null)
            {
                // bei Charge abweichen
                // = inner join zu abaPalettenPosChargen
                sql += " INNER JOIN abaPalettenPosChargen WITH(ReadUncommitted)  " +
                " ON abaPalettenPos.Mandant = abaPalettenPosChargen.Mandant  " +
                " AND abaPalettenPos.Versandeinheit = abaPalettenPosChargen.Versandeinheit  " +
                " AND abaPalettenPos.Belegjahr = abaPalettenPosChargen.Belegjahr  " +
                " AND abaPalettenPos.StID = abaPalettenPosChargen.StID";
            }
            string sqlWhere = $" WHERE abaPaletten.Mandant = @Mandant" +
                    $" AND abaPalettenPos.Artikelnummer = @artikelnummer" +
                    $" AND abaPalettenPos.AuspraegungID = @auspraegungId" +
                    $" AND abaPaletten.IstInBestand = -1";

            if (chargen != null && chargen.Length > 0)
                sqlWhere += $" AND abaPalettenPosChargen.Charge IN @chargen";
            // A null or empty platzIds adds no place filter, so pallets on every place are
            // returned. The arrays are passed as parameters for the IN lists.
            if(platzIds != null && platzIds.Length > 0)
                sqlWhere += $" AND abaPaletten.LagerplatzID IN @platzIds";

            sql += sqlWhere;

            return man.MainDevice.Query<PaletteKey>(sql, new { Mandant = man.Id, artikelnummer, auspraegungId, platzIds, chargen });
        }

        public static IEnumerable<VersandeinheitLagerbewegungenItem> GetLagerbewegungen(Mandant man, long versandeinheit, short belegjahr)
        {
            // The inner join drops pallet links whose BuchungsId has no booking row. The left
            // joins keep bookings whose places or article are missing and leave those columns
            // null.
            string sql = @"SELECT abaLagerPaletten.Versandeinheit, abaLagerPaletten.Belegjahr, abaLagerPaletten.BuchungsId " +
            ", ELBELORLagerplatzbuchungen.Job AS LagerjobId " +
            ", ELBELORLagerplatzbuchungen.HerkunftsLPKennung " +
            ", ELBELORLagerplatzbuchungen.ZielLPKennung " +
            ", ELBELORLagerplatzbuchungen.Bewegungsdatum " +
            ", ELBELORLagerplatzbuchungen.Bewegungsart " +
            ", ELBELORLagerplatzbuchungen.Bestandswirkung " +
            ", ELBELORLagerplatzbuchungen.Status " +
            ", ELBELORLagerplatzbuchungen.Artikelnummer " +
            ", ELBELORLagerplatzbuchungen.AuspraegungID " +
            ", ELBELORLagerplatzbuchungen.MengeBasis " +
            ", ELBELORLagerplatzbuchungen.MengeLager " +
            ", ELBELORLagerplatzbuchungen.Timestamp " +
            " " +
            ", hlp.Kurzbezeichnung AS HerkunftsLagerplatz " +
            ", zlp.Kurzbezeichnung AS ZielLagerplatz " +
            " " +
            ", ELBELORArtikel.Matchcode AS ArtikelMatchcode " +
            ", ELBELORArtikel.Basismengeneinheit " +
            ", ELBELORArtikel.DezimalstellenBasis " +
            ", ELBELORArtikel.Lagermengeneinheit " +
            ", ELBELORArtikel.DezimalstellenLager " +
            " FROM abaLagerPaletten WITH(ReadUncommitted) " +
            " INNER JOIN ELBELORLagerplatzbuchungen WITH(ReadUncommitted) " +
            " ON ELBELORLagerplatzbuchungen.Mandant = abaLagerPaletten.Mandant " +
            " AND ELBELORLagerplatzbuchungen.BuchungsID = abaLagerPaletten.BuchungsId " +
            " LEFT JOIN ELBELORLagerplaetze AS hlp WITH(ReadUncommitted) " +
            " ON hlp.Mandant = ELBELORLagerplatzbuchungen.Mandant " +
            " AND hlp.PlatzID = ELBELORLagerplatzbuchungen.HerkunftsLPKennung " +
            " LEFT JOIN ELBELORLagerplaetze AS zlp WITH(ReadUncommitted) " +
            " ON zlp.Mandant = ELBELORLagerplatzbuchungen.Mandant " +
            " AND zlp.PlatzID = ELBELORLagerplatzbuchungen.ZielLPKennung " +
            " LEFT JOIN ELBELORArtikel WITH(ReadUncommitted) " +
            " ON ELBELORArtikel.Mandant = ELBELORLagerplatzbuchungen.Mandant " +
            " AND ELBELORArtikel.Artikelnummer = ELBELORLagerplatzbuchungen.Artikelnummer";

            string sqlWhere = $" WHERE abaLagerPaletten.Mandant = @Mandant" +
                    $" AND abaLagerPaletten.Versandeinheit = @Versandeinheit" +
                    $" AND abaLagerPaletten.Belegjahr = @Belegjahr";

            sql += sqlWhere;

            // Parameter names differ in case from @Versandeinheit and @Belegjahr. They are
            // supplied as the anonymous object's versandeinheit and belegjahr properties.
            return man.MainDevice.Query<VersandeinheitLagerbewegungenItem>(sql, new { Mandant = man.Id, versandeinheit, belegjahr });
        }
    }
}
