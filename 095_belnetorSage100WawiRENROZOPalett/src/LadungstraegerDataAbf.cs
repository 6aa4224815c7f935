/*
 * Reads and writes the load carriers recorded for a sales or purchase document, choosing the VK or
 * EK tables by a flag. Save replaces a document's rows by deleting them all and then inserting the
 * given items one by one. The Beleg-based loader fetches the rows once and splits them into
 * delivery and return lists. It keeps the container on the document so that later calls share it.
 * UpdateVerleihJobId stores a job id on the document header.
 */
using System.Collections.Generic;
using System.Linq;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten
{
    public static class LadungstraegerDataAbf
    {
        /// <summary>
        /// Names the header column that UpdateVerleihJobId writes, although that method spells the
        /// column out in its SQL instead of using this constant.
        /// </summary>
        public const string UserFieldLadungstragerJobId = "USER_LadungstraegerJobID";

        static IEnumerable<LadungstraegerItem> Get(Mandant man, int belId, bool vk)
        {
            string table = vk ? "abaVKLadungstraeger" : "abaEKLadungstraeger";
            string sql = "select * from " + table + " with (readuncommitted) where Mandant=@Mandant and BelId=@BelId";
            // Rows are matched by client and BelId and are read without waiting for locks.
            return man.MainDevice.Query<LadungstraegerItem>(sql, new { Mandant = man.Id, BelId = belId });
        }

        public static void UpdateVerleihJobId(Mandant man, int belId, int jobId, bool vk)
        {
            string table = vk ? "KHKVKBelege" : "KHKEKBelege";

            string sql = "update " + table + " set USER_LadungstraegerJobID = @jobId where Mandant = @manId and BelId = @belId";
            man.MainDevice.Execute(sql, new { manId = man.Id, jobId = jobId, belId = belId });
        }

        public static void Delete(Mandant man, int belId, bool vk)
        {
            string table = vk ? "abaVKLadungstraeger" : "abaEKLadungstraeger";
            string sql = "delete from " + table + " where Mandant = @Mandant and BelId = @belId";

            man.MainDevice.Execute(sql, new { Mandant = man.Id, belId = belId });
        }

        public static void Insert(Mandant man, int belId, bool vk, IEnumerable<LadungstraegerItem> lts)
        {
            string table = vk ? "abaVKLadungstraeger" : "abaEKLadungstraeger";
            string sql = "insert into " + table +
                " (Mandant,BelId,Ladungstraeger,Verursacher,Anzahl,Artikelnummer,Typ,AnzahlFaktor,Berechnungsart,BuchungID) values (@Mandant,@BelId,@Ladungstraeger,@Verursacher,@Anzahl,@Artikelnummer,@Typ,@AnzahlFaktor,@Berechnungsart,@BuchungID)";
            foreach (LadungstraegerItem lt in lts)
                man.MainDevice.Execute(sql, lt, new Dictionary<string, object> { { "BelId", belId } });
        }

        public static void Save(Mandant man, int belId, bool vk, IEnumerable<LadungstraegerItem> lts)
        {
            // Deleting first means that items absent from lts are removed, so passing an empty
            // sequence clears the document's load carriers.
            Delete(man, belId, vk);
            Insert(man, belId, vk, lts);
        }

        static LadungstraegerContainer GetLadungstraegerContainer(Mandant man, int belId, bool vk)
        {
            // A BelId of 0 returns an empty container without querying.
            if (belId == 0) return new LadungstraegerContainer();
            IEnumerable<LadungstraegerItem> lts = Get(man, belId, vk);
            LadungstraegerContainer lt_container = new LadungstraegerContainer();
            foreach (LadungstraegerItem item in lts)
            {
                // Rows are split by Verursacher into LtLief and LtRueck; rows with any other
                // Verursacher are not kept in the container.
                if (item.Verursacher == LadungstraegerVerursacher.Lieferung) lt_container.LtLief.Add(item);
                if (item.Verursacher == LadungstraegerVerursacher.Rueckgabe) lt_container.LtRueck.Add(item);
            }
            return lt_container;
        }

        /// <summary>
        /// Loads the container once per document and stores it in the document's GARRITIX properties.
        /// Later calls return that same instance, so changes made to it are visible to every
        /// caller.
        /// </summary>
        public static LadungstraegerContainer GetLadungstraegerContainer(Mandant man, Beleg beleg)
        {
            LadungstraegerContainer lc = null;
            if (beleg.GarritixProperties.ExistParameter("belnetorPalettenLadungstraeger") == false)
            {
                // The document's Handle serves as BelId, so a Handle of 0 gives an empty container
                // that is still stored and reused by later calls.
                lc = GetLadungstraegerContainer(man, beleg.Handle, beleg.Erfassungsart == Erfassungsart.VerkaufAbf);
                beleg.GarritixProperties.ObjectValues["belnetorPalettenLadungstraeger"] = lc;
            }
            else
            {
                lc = (LadungstraegerContainer)beleg.GarritixProperties.ObjectValues["belnetorPalettenLadungstraeger"];
            }
            return lc;
        }
    }
}
