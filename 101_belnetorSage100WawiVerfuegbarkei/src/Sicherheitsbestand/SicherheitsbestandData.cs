using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Sicherheitsbestand
{
    /// <summary>A safety stock of an article (variant, site) kept for a customer and document kind (empty: for all).</summary>
    public class SicherheitsbestandItem
    {
        public int ID { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public string Kto { get; set; }
        public string Kennzeichen { get; set; }
        public string Standort { get; set; }
        public decimal? Bestand { get; set; }
        public decimal? BestandUrsprung { get; set; }
        public Enums.ReduceSicherheitsbestand? BestandReduzieren { get; set; }
    }

    /// <summary>The safety stocks in tAbaVerfuegbarkeitSicherheitsbestand.</summary>
    public static class SicherheitsbestandData
    {
        const string Select = "SELECT ID, Artikelnummer, AuspraegungID, Kto, Kennzeichen, Standort, Bestand, BestandUrsprung, BestandReduzieren " +
            "FROM tAbaVerfuegbarkeitSicherheitsbestand WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID " +
            "AND ISNULL(Standort, '') = ISNULL(@Standort, '')";

        /// <summary>The safety stocks of the article that hold for the customer and document kind (own or for all).</summary>
        public static IEnumerable<SicherheitsbestandItem> Get(Mandant man, string artikelnummer, int auspraegungId, string kunde, string kennzeichen, string standort)
        {
            return man.MainDevice.Query<SicherheitsbestandItem>(Select + " AND (ISNULL(Kto, '') = '' OR Kto = @Kto) AND (ISNULL(Kennzeichen, '') = '' OR Kennzeichen = @Kennzeichen)",
                new { Mandant = man.Id, Artikelnummer = artikelnummer, AuspraegungID = auspraegungId, Standort = standort, Kto = kunde, Kennzeichen = kennzeichen }).ToList();
        }

        /// <summary>The safety stock kept for exactly this customer and document kind; null when there is none.</summary>
        public static SicherheitsbestandItem GetKundeSicherheitsbestand(Mandant man, string artikelnummer, int auspraegungId, string kunde, string kennzeichen, string standort)
        {
            return man.MainDevice.QueryFirstOrDefault<SicherheitsbestandItem>(Select + " AND Kto = @Kto AND Kennzeichen = @Kennzeichen",
                new { Mandant = man.Id, Artikelnummer = artikelnummer, AuspraegungID = auspraegungId, Standort = standort, Kto = kunde, Kennzeichen = kennzeichen });
        }

        public static void Save(Mandant man, SicherheitsbestandItem item)
        {
            man.MainDevice.Execute("UPDATE tAbaVerfuegbarkeitSicherheitsbestand SET Bestand = @Bestand WHERE Mandant = @Mandant AND ID = @ID",
                new { Mandant = man.Id, item.ID, item.Bestand });
        }
    }
}
