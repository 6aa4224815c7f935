/*
 * Creates stock-limit rows for the article variants and storage places that match a set of from/to
 * filters, and deletes such rows by ID. Create asks LagerbestandsgrenzenData.GetTemplate for
 * candidate rows and passes them to ExecuteInsert, which skips rows that already exist. Delete
 * parses a semicolon-separated key string and issues one delete per key. Both work on the Mandant
 * given to the constructor.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Wawi.Extension.Data;
using Renlarex.Core.Tools;
using belnetor.Sage100.Wawi.Extension.Entities;

namespace belnetor.Sage100.Wawi.Extension.BusinessLogic
{
    public class LagerbestandsgrenzenManager
    {
        private readonly Mandant _mandant;

        public LagerbestandsgrenzenManager(Mandant mandant)
        {
            _mandant = mandant;
        }

        public void Create(string artikelnummerVon, string artikelnummerBis,
                                                                string standortVon, string standortBis,
                                                                string kommissionierzoneVon, string kommissionierzoneBis,
                                                                string lagerkennungVon, string lagerkennungBis,
                                                                string kurzbezeichnungVon, string kurzbezeichnungBis)
        {
            // A blank bound leaves that side of its range open, so passing all bounds empty
            // selects every variant of the Mandant paired with its storage locations.
            List<LagerbestandsgrenzenItem> list = LagerbestandsgrenzenData.GetTemplate(_mandant, artikelnummerVon, artikelnummerBis, standortVon, standortBis, 
                                                                                        kommissionierzoneVon, kommissionierzoneBis, lagerkennungVon, lagerkennungBis,
                                                                                        kurzbezeichnungVon, kurzbezeichnungBis);

            // When nothing matches, no insert statement is sent at all.
            if (list == null || list.Count == 0)
                return;

            LagerbestandsgrenzenData.ExecuteInsert(_mandant, list);
        }

        public void Delete(String selectedKeys)
        {
            if (String.IsNullOrEmpty(selectedKeys))
                return;

            // Quotes are stripped so that quoted keys still convert to numbers.
            selectedKeys = selectedKeys.Replace("\"", "");

            /*
             * ;;1;;2; -> 1;2
             */
            var list = selectedKeys.Split(new string[] { ";" }, StringSplitOptions.RemoveEmptyEntries).ToList();

            // Each key is deleted on its own call, in string order; for example, the quoted keys 3
            // and 7 separated by ";;" become deletes for ID 3 and then ID 7.
            foreach (var key in list)
            {
                LagerbestandsgrenzenData.ExecuteDelete(_mandant, ConversionHelper.ToInt32(key));
            }
        }
    }
}
