/*
 * Reads a location with the storage places of its articles from abaStandorte and
 * abaStandorteArtikel. It also reads and writes which dispatch stacks serve a location, in
 * abaDispoStapelStandorte. Every statement goes through the company's main device, so it runs on
 * that device's connection inside its open transaction. StandortData.Get loads the location row
 * first and its article rows only after that. DispoStapelStandortData.Save inserts or updates one
 * row, keyed by company, stack and location.
 */
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Integration.Standort.Data
{
    /// <summary>
    /// A location (site) of the company: its goods recipient, its default customer, how material is
    /// booked back retrogradely, and the storage place of each article kept there.
    /// </summary>
    public class Standort
    {
        public short Mandant { get; set; }
        public string Kennzeichen { get; set; }
        public int? AdresseWarenempfaenger { get; set; }
        public string DefaultKunde { get; set; }
        public short ModusRetrogradBuchen { get; set; }
        /// <summary>
        /// Starts as an empty list, so a Standort built in code never has a null list; Get replaces
        /// it with the rows it reads.
        /// </summary>
        public List<StandortArtikel> Artikel { get; set; } = new List<StandortArtikel>();
    }

    public class StandortArtikel
    {
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public int? PlatzID { get; set; }
    }

    /// <summary>
    /// The locations a dispatch stack (Dispostapel) supplies.
    /// </summary>
    public class DispoStapelStandort
    {
        public short Mandant { get; set; }
        public string Standort { get; set; }
        public string Stapelkennung { get; set; }
        public short Stapeltyp { get; set; }
    }

    public static class StandortData
    {
        /// <summary>The location with its articles (abaStandorte, abaStandorteArtikel); null when it is not defined.</summary>
        public static Standort Get(Mandant man, string standort)
        {
            // The column Standort is aliased to Kennzeichen so that Dapper fills that property by
            // name. The readuncommitted hint also lets the read see rows other transactions have
            // not committed yet.
            var item = man.MainDevice.QueryFirstOrDefault<Standort>(
                "select Mandant, Standort as Kennzeichen, AdresseWarenempfaenger, DefaultKunde, ModusRetrogradBuchen from abaStandorte with (readuncommitted) where Mandant = @Mandant and Standort = @standort",
                new { Mandant = man.Id, standort });
            // A location that is not defined returns null before the article query runs. A defined
            // location without article rows gets an empty list.
            if (item == null) return null;
            item.Artikel = man.MainDevice.Query<StandortArtikel>(
                "select Artikelnummer, AuspraegungID, PlatzID from abaStandorteArtikel with (readuncommitted) where Mandant = @Mandant and Standort = @standort",
                new { Mandant = man.Id, standort }).ToList();
            return item;
        }
    }

    public static class DispoStapelStandortData
    {
        public static DispoStapelStandort Get(Mandant man, string stapelkennung, string standort)
        {
            // The columns of select * are mapped by name onto the four properties. The result is
            // null when no row matches the company, stack and location.
            return man.MainDevice.QueryFirstOrDefault<DispoStapelStandort>(
                "select * from abaDispoStapelStandorte with (readuncommitted) where Mandant = @Mandant and Stapelkennung = @stapelkennung and Standort = @standort",
                new { Mandant = man.Id, stapelkennung, standort });
        }

        public static void Save(Mandant man, DispoStapelStandort item)
        {
            // A new key inserts all four columns; an existing key only gets its Stapeltyp
            // overwritten. The item itself is the parameter object, so the company comes from
            // item.Mandant here, not from man.Id as in Get.
            man.MainDevice.Execute(
                "if not exists(select 1 from abaDispoStapelStandorte where Mandant = @Mandant and Stapelkennung = @Stapelkennung and Standort = @Standort) "
                + "begin insert into abaDispoStapelStandorte (Mandant, Standort, Stapelkennung, Stapeltyp) values (@Mandant, @Standort, @Stapelkennung, @Stapeltyp) end "
                + "else begin update abaDispoStapelStandorte set Stapeltyp = @Stapeltyp where Mandant = @Mandant and Stapelkennung = @Stapelkennung and Standort = @Standort end",
                item);
        }
    }
}
