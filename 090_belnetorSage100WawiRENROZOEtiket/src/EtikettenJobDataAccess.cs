/*
 * Reads, saves and closes label job rows for production orders in one table, and looks up the
 * workstation for a communication command in another. Get returns the open job of one order
 * number, Save gives a new job its number and then upserts it by client and job number, and Stop
 * closes every open job of a set of order numbers. All calls run on the client's main device. Both
 * lookups read with readuncommitted, so they can return rows that other transactions have not yet
 * committed.
 */
using System;
using System.Linq;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Shared;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.RENROZO.Etikettierung
{
    public static class VEEtikettenJobData
    {
        /// <summary>
        /// The match condition for the upsert in Save. Its parameters are bound by name from the
        /// item's Mandant and PalettenJob properties, so these two values decide whether a row is
        /// updated or inserted.
        /// </summary>
        const string TableClause = "Mandant = @Mandant and PalettenJob = @PalettenJob";
        const string Table = "abaPalettenEtikettenJobs";

        /// <summary>
        /// Returns the first not-finished job row for the given order number in this client, or
        /// null when there is none. The query has no order by, so if an order has several open
        /// jobs, which one comes back is not fixed.
        /// </summary>
        public static VEEtikettenJobItem Get(Mandant mandant, int belId)
        {
            // isnull maps a NULL finished flag to 0, so rows whose flag was never set count as
            // open. Any other nonzero value excludes the row.
            const string query = "select * from abaPalettenEtikettenJobs with (readuncommitted) where Mandant = @Mandant and ProdAuftragNr = @belId and isnull(IstBeendet, 0) = 0";

            return mandant.MainDevice.QueryFirstOrDefault<VEEtikettenJobItem>(query, new { Mandant = mandant.Id, belId });
        }

        /// <summary>
        /// Changes the passed item: a new job number is written into PalettenJob, so after the call
        /// the caller's item already carries the key of its row.
        /// </summary>
        public static void Save(Mandant mandant, VEEtikettenJobItem item)
        {
            // Zero marks an unsaved job. A number is drawn only in that case, so saving the same
            // item a second time updates its row instead of adding another one.
            if (item.PalettenJob == 0)
                item.PalettenJob = mandant.MainDevice.GetAbaTan(mandant.Id, "abaGetPalettenTan", Table, 1);

            // The device's connection and transaction are handed to the builder along with the
            // table name and the key clause.
            var sqlUpsert = SqlBuilder.GetSqlUpsertString<VEEtikettenJobItem>(
                mandant.MainDevice.RealConnection(),
                mandant.MainDevice.RealTransaction(),
                Table,
                TableClause
            );

            // The item is the parameter object, so every placeholder in the built statement, the
            // key columns included, takes its value from the property of the same name.
            mandant.MainDevice.Execute(sqlUpsert, item);
        }

        /// <summary>
        /// Sets the finished flag to -1 on all jobs of the listed order numbers in this client.
        /// Rows that already hold -1 are skipped, so closing the same orders twice writes nothing
        /// new. Rows with another nonzero flag are still set to -1.
        /// </summary>
        public static void Stop(Mandant mandant, int[] belids)
        {
            // The list parameter after "in" is expanded into one value per array element, so one
            // statement closes the jobs of several orders.
            const string query = "update abaPalettenEtikettenJobs set IstBeendet = -1 where Mandant = @Mandant and ProdAuftragNr in @belids and isnull(IstBeendet, 0) != -1";

            mandant.MainDevice.Execute(query, new { Mandant = mandant.Id, belids});
        }
    }

    /// <summary>
    /// One row of the label job table. The property names serve as column names both when query
    /// results are mapped onto it and when Save binds its parameters, so renaming a property breaks
    /// both directions.
    /// </summary>
    public class VEEtikettenJobItem
    {
        public Int16 Mandant { get; set; }  
        public Int32 ProdAuftragNr { get; set; }  
        /// <summary>
        /// The row key within a client. Zero means no number has been drawn yet, as checked in
        /// Save.
        /// </summary>
        public Int32    PalettenJob { get; set; }  
        public string Artikelnummer { get; set; }  
        public string Bezeichnung1 { get; set; }  
        public string Bezeichnung2 { get; set; }  
        public string StatusBearbeiter { get; set; }  
        public DateTime? StatusDatum { get; set; }  
        public int? Periode { get; set; }  
        public decimal?    Nettogewicht { get; set; }  
        public decimal?    Bruttogewicht { get; set; }  
        public string MaschinenNr { get; set; }  
        public string Ziellager { get; set; }  
        public bool MehrprodZulaessig { get; set; }  
        public string Restpaletten { get; set; }  
        public bool IstFreigegeben { get; set; }  
        public DateTime? Freigabedatum { get; set; }  
        public string FreigegebenVon { get; set; }  
        public bool IstBeendet { get; set; }  
        public string    EANHandelseinheitIndustrie { get; set; }  
        public string EANHandelseinheit { get; set; }  
        public string EANVerbrauchereinheit { get; set; }  
        public string    MEHandelseinheit { get; set; }  
        public string MEVerbrauchereinheit { get; set; }  
        public decimal?    MengeHandelseinheiten { get; set; }  
        public decimal?    MengeVerbrauchereinheiten { get; set; }  
        public int?    AnzahlIEKartonProLage { get; set; }  
        public int?    AnzahlLagen { get; set; }  
        public string ReferenzArtikelnummer { get; set; }  
        public Int32 AuspraegungID { get; set; }  
        public Int16 Belegjahr { get; set; }  
        public string Betriebsnummer { get; set; }  
        public Int32?    ZielLagerplatzID { get; set; }  
        public bool IstTemporaer { get; set; }  
        public decimal?    Sollmenge { get; set; }  
        public decimal?    SollmengeBasis { get; set; }  
        public string SollmengeEinheit { get; set; }  
        public Int16?    SollmengeArt { get; set; }  
        public decimal?    Menge { get; set; }  
        public decimal?    MengeBasis { get; set; }  
        public string Mengeneinheit { get; set; }  
        public Int16?    MengeArt { get; set; }  
        public string MengeBasisEinheit { get; set; }  
        public Int16?    MengeBasisNKS { get; set; }  
        public decimal?    MengeLagerUmrechnung { get; set; }  
        public string MengeLagerEinheit { get; set; }  
        public Int16?    MengeLagerNKS { get; set; }  
        public decimal?    MengeVKUmrechnung { get; set; }  
        public string MengeVKEinheit { get; set; }  
        public Int16?    MengeVKNKS { get; set; }  
        public decimal?    MengeVPUmrechnung { get; set; }  
        public string MengeVPEinheit { get; set; }  
        public Int16?    MengeVPNKS { get; set; }  
        public Int16?    MengeartHandelseinheit { get; set; }  
        public decimal?    MengeHandelseinheitUmrechnung { get; set; }  
        public decimal?    MengeVerbrauchereinheitenJeHandelseinheit { get; set; }  
        public Int16?    MengeartVerbrauchereinheit { get; set; }  
        public float?    MengeVerbrauchereinheitUmrechnung { get; set; }  
        public decimal?    Istmenge { get; set; }  
        public decimal?    IstmengeBasis { get; set; }  
        public Int32? VorIdEk { get; set; }  
        public Int32? VorIdVk { get; set; }  
        public string Kunde { get; set; }  
        public string KundeMatchcode { get; set; }  
        public string KundeName1 { get; set; }  
        public string KundeName2 { get; set; }  
        public Int32?    KundeAdressNr { get; set; }  
        public string KundeAnrede { get; set; }  
        public string KundeZusatz { get; set; }  
        public string KundeStrasse { get; set; }  
        public string KundeLand { get; set; }  
        public string KundePLZ { get; set; }  
        public string KundeOrt { get; set; }  
        public string KundeILN { get; set; }  
        public string Lieferant { get; set; }  
        public string LieferantMatchcode { get; set; }  
        public string LieferantName1 { get; set; }  
        public string LieferantName2 { get; set; }  
        public Int32?    LieferantAdressNr { get; set; }  
        public string LieferantAnrede { get; set; }  
        public string LieferantZusatz { get; set; }  
        public string LieferantStrasse { get; set; }  
        public string LieferantLand { get; set; }  
        public string LieferantPLZ { get; set; }  
        public string LieferantOrt { get; set; }  
        public string LieferantILN { get; set; }  
        public int?    BelIDEK { get; set; }  
        public string BelegnummerEK { get; set; }  
        public int?    BelIDVK { get; set; }  
        public string BelegnummerVK { get; set; }  
        public short? Chargenpflicht { get; set; }
        public short? Nachweispflicht { get; set; }
        public int?    PpsVkVerursacherVorID { get; set; }  
        public int?    PpsVkVerursacherBelPosID { get; set; }
        public string Lagentrenner { get; set; }  
    }

    /// <summary>
    /// One row linking a communication command to a workstation within a client.
    /// </summary>
    public class EtikettierungCommApItem
    {
        public Int16  Mandant { get; set; }
        public string  CommCommand { get; set; }
        public string  Arbeitsplatz { get; set; }
    }

    public static class EtikettierungCommApData
    {
        /// <summary>
        /// Matches the command string exactly within the client. Returns null when no row matches,
        /// so callers must handle an unknown command.
        /// </summary>
        public static EtikettierungCommApItem Get(Mandant mandant, string commInput)
        {
            const string query = "select * from abaPalEtiComm2Arbeitsplatz with (readuncommitted) where Mandant = @Mandant and CommCommand = @commInput";

            return mandant.MainDevice.QueryFirstOrDefault<EtikettierungCommApItem>(query, new { Mandant = mandant.Id, commInput });
        }
    }
}
