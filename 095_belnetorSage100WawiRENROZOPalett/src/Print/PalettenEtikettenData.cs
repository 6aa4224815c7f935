/*
 * Database lookups for pallet label printing: the available label layouts, and the sales data
 * behind a production order. GetVKBelPosIdVerursacherByFaBelId, GetVKVorgangIdByBelPosId and
 * RefreshKundenDetailsByVerursacherBelPosId lead from a production order to a sales position, a
 * process, and a sales document with its customer. Each returns 0 or does nothing when given 0.
 * The SQL uses READUNCOMMITTED, so it does not wait for locks and may see uncommitted rows.
 */
using System.Collections.Generic;
using System.Linq;
using belnetor.RENROZO;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using Dapper;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Wawi.Etikettierung;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.Print
{
    public static class PalettenEtikettenData
    {
        /// <summary>
        /// Reads the label packages for the mandant and label type from the main database, then
        /// resolves their layouts from the global database.
        /// </summary>
        public static IEnumerable<SysMetadataCacheItem> EtikettenListeAppDesigner(Mandant man, EtikettTypen etikettenTyp, string bericht)
        {
            var packages = DruckAppDesignerData.EtikttenPartnerPackages(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, (short)etikettenTyp).ToList();
            return DruckAppDesignerData.EtikettenListeAppDesigner(man.GlobalDevice.RealConnection(), man.GlobalDevice.RealTransaction(), Renlarex.OfficeLine.Shared.CommonConstants.LibraryVersion, packages, "");
        }

        public static int GetVKBelPosIdVerursacherByFaBelId(Mandant man, int faBelId)
        {
            if (faBelId == 0)
                return 0;

            // Picks the cause rows with Verursachertyp 0 and RueckmeldungID 0 for the order; if
            // several match, ExecuteScalar takes the first column of the first row.
            const string sql = @"select VerursacherId FROM ELBELORPpsFaBelegeBedarfVerursacher WITH(ReadUnCommitted) " +
                               " WHERE ELBELORPpsFaBelegeBedarfVerursacher.Mandant = @Mandant " +
                               "AND ELBELORPpsFaBelegeBedarfVerursacher.Verursachertyp = 0 " +
                               " AND ELBELORPpsFaBelegeBedarfVerursacher.RueckmeldungID = 0 " +
                               "AND ELBELORPpsFaBelegeBedarfVerursacher.BelID = @faBelId";

            return man.MainDevice.ExecuteScalar<int>(sql, new
            {
                Mandant = man.Id, faBelId
            });
        }

        public static int GetVKVorgangIdByBelPosId(Mandant man, int belPosId)
        {
            if (belPosId == 0)
                return 0;

            // Joins the sales document position to its process position through VorPosID; ISNULL
            // turns a missing VorID into 0.
            const string sql = @"select ISNULL(KHKVKVorgaengePositionen.VorID, 0) FROM KHKVKVorgaengePositionen WITH(ReadUnCommitted) " +
                               " INNER JOIN KHKVKBelegePositionen WITH(ReadUnCommitted) " +
                               " ON KHKVKVorgaengePositionen.Mandant = KHKVKBelegePositionen.Mandant " +
                               " AND KHKVKVorgaengePositionen.VorPosID = KHKVKBelegePositionen.VorPosID " +
                               "WHERE KHKVKVorgaengePositionen.Mandant = @Mandant " +
                               "AND KHKVKBelegePositionen.BelPosID = @belPosId";

            return man.MainDevice.ExecuteScalar<int>(sql, new
            {
                Mandant = man.Id, belPosId
            });
        }

        /// <summary>
        /// Fills the customer and sales document fields of item from the sales document that owns
        /// belPosId. It does nothing when belPosId is 0, when item already has a Kunde, or when no
        /// document is found, so this method fills an item at most once.
        /// </summary>
        public static void RefreshKundenDetailsByVerursacherBelPosId(Mandant man, int belPosId, DruckPaletteItem item)
        {
            if (belPosId == 0)
                return;

            if (!string.IsNullOrWhiteSpace(item.Kunde))
                return;

            const string sql = @"select top 1 BelID FROM KHKVKBelegePositionen with (readuncommitted) where Mandant = @Mandant and BelPosID = @belPosId";

            var belId = man.MainDevice.ExecuteScalar<int>(sql, new
            {
                Mandant = man.Id, belPosId
            });

            if (belId == 0)
                return;

            var beleg = AbfBelegDataProvider.GetBelegVerkauf(man, belId);

            if (beleg == null)
                return;

            var wawiMethods = new Renlarex.OfficeLine.Engine.WawiMethods(man.MainDevice, man.Id, man.PropertyManager);

            // FormatBelegnummer takes year and number by ref, so they are copied into locals
            // first.
            var j = beleg.BelegjahrValue;
            var n = beleg.BelegnummerValue;

            item.BelIDVK = beleg.BelID;
            item.VorIdVk = beleg.VorID;
            item.BelegnummerVK = wawiMethods.FormatBelegnummer(ref j, ref n, belId);
            item.Sprache = beleg.SpracheValue;
            item.KundeAdressNr = beleg.A1AdressNr;
            item.Kunde = beleg.A0EmpfaengerValue;
            item.KundeName1 = beleg.A1Name1Value;
            item.KundeName2 = beleg.A1Name2Value;
            item.KundeMatchcode = beleg.A0MatchcodeValue;
            item.KundeAnrede = beleg.A1AnredeValue;
            item.KundeLand = beleg.A1LandValue;
            item.KundeOrt = beleg.A1OrtValue;
            item.KundePLZ = beleg.A1PLZValue;
            item.KundeStrasse = beleg.A1StrasseValue;
            item.KundeZusatz = beleg.A1ZusatzValue;
            // KundeILN is cleared rather than read from the document.
            item.KundeILN = "";
        }
    }
}
