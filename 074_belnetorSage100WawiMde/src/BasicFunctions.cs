using System;
using System.Data.Common;
using System.Reflection;
using System.IO;
using System.Text;
using Renlarex.OfficeLine.Engine;
using Renlarex.Core.Tools;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using System.Linq;
using belnetor.Mde;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Mde
{
    public static class BasicFunctions
    {
        /// <summary>Whether the pallet (RVB) assemblies are there (BuildEngineFactory of 029).</summary>
        public static bool HasRVB() => belnetor.Sage100.Integration.BuildEngine.BuildEngineFactory.HasRVB();

        /// <summary>
        /// Reports whether the RENROZO pallet assembly is deployed beside this assembly; only the
        /// file's presence is checked, it is not loaded.
        /// </summary>
        public static bool HasRENROZO()
        {
            string location = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            string renrozoFile = Path.Combine(location, "belnetor.Sage100.Wawi.RENROZO.Paletten.dll");

            return File.Exists(renrozoFile);

        }

        /// <summary>
        /// Looks up the customer's RFID pallet label flag, by the document's recipient account or,
        /// failing that, by the recipient of its sales process.
        /// </summary>
        public static bool IsRFIDKunde(Mandant man, MdeBeleg mdeBeleg)
        {
            var where = new StringBuilder();

            // With neither a recipient nor a positive process ID there is no customer to look up.
            if (!string.IsNullOrEmpty(mdeBeleg.Empfaenger))
                where.AppendFormat("Mandant = {0} and Kto = {1}", man.Id, mdeBeleg.Empfaenger.ToSqlString());
            else if (mdeBeleg.VorgangID > 0)
            {
                where.AppendFormat("Mandant = {0}", man.Id);
                where.AppendFormat(" AND Kto = (SELECT TOP 1 Empfaenger FROM KHKVKVorgaenge with (readuncommitted) WHERE Mandant = {0} AND VorId = {1})", man.Id, mdeBeleg.VorgangID);

            }
            else
                return false;
            // Any lookup failure is swallowed and treated as an RFID customer.
            try
            {
                return man.MainDevice.GenericConnection.Lookup.GetBoolean("USER_IstRFIDPalettenEtikett", "ELBELORKontokorrent WITH (ReadUnCommitted)", where.ToString());
            }
            catch (Exception)
            {
            }

            // Reached only when the lookup throws, so the default is true.
            return true;

        }

        /// <summary>
        /// Returns the description of the group entry for the given type and group, which holds the
        /// printer name; null if no such group exists.
        /// </summary>
        public static string GetPrinterNameByELBELORGruppen(Mandant man, string gruppe, int typ)
        {
            var item = Shared.Data.GruppenData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, typ, gruppe, true);

            if (item == null)
                return null;
            
            return item.Bezeichnung;
        }

    }
}
