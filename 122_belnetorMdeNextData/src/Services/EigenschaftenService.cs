/*
 * Resolves one value per Eigenschaft for a given code from the Eigenschaften list, which must be
 * assigned before the call.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data.Services
{
    public class EigenschaftenService
    {
        public List<EigenschaftenItem> Eigenschaften { get; set; }

        public Dictionary<int,string> GetEigenschaften(string kennzeichen)
        {
            Dictionary<int, string> result = new Dictionary<int,string>();
            // GroupBy keeps list order within each group, so an earlier item wins whenever several
            // qualify.
            IEnumerable<IGrouping<int, EigenschaftenItem>> groups = this.Eigenschaften.GroupBy(e => e.Eigenschaft);
            foreach (IGrouping<int,EigenschaftenItem> group in groups)
            {
                // Case-insensitive substring match that skips any Bereich containing "*". For
                // example, code "we" matches Bereich "WE,WA". A null Bereich or a null code throws
                // here.
                EigenschaftenItem eigenschaft = group.FirstOrDefault(i => i.Bereich.ToUpper().Contains(kennzeichen.ToUpper()) && !i.Bereich.ToUpper().Contains("*"));
                // Falls back to an item whose Bereich is exactly "*"; a Bereich such as "WE*" fits
                // neither pass.
                if (eigenschaft == null)
                    eigenschaft = group.FirstOrDefault(i => i.Bereich == "*");

                // Each key appears once, because the chosen item's Eigenschaft equals group.Key.
                // When nothing matches, the key maps to null.
                if (eigenschaft != null)
                    result.Add(eigenschaft.Eigenschaft, eigenschaft.Wert);
                else
                    result.Add(group.Key, null);
            }

            return result;
        }
    }
}
