/*
 * Extension methods that map captured document data to Sage objects: the employee number of a
 * captured document, and batch and serial number lists converted into the collections the stock
 * engine takes.
 */
using Renlarex.Core.Data;
using System.Collections.Generic;
using belnetor.Mde;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.LagerEngine;

namespace belnetor.Sage100.Wawi.Mde
{
    public static class Extensions
    {
        public static string GetMitarbeiterNummer(this MdeBeleg mdeBeleg, Mandant man)
        {
            // The capturing user is preferred; the editor is used only when the capturing user is
            // empty or whitespace.
            string mitarbeiternummer = string.IsNullOrWhiteSpace(mdeBeleg.MdeErfasser) ? mdeBeleg.Bearbeiter : mdeBeleg.MdeErfasser;
            return man.GetMitarbeiternummer(mitarbeiternummer);
        }

        public static ChargenEintragCollection ToChargenEintragCollection(this IEnumerable<MdeBelegPositionReferenzCh> chargen)
        {
            ChargenEintragCollection res = new ChargenEintragCollection();
            // A batch without a quantity is added with quantity 0.
            chargen.ForEach(c => res.Add(new ChargenEintrag
            {
                Charge = c.Charge,
                Menge = c.Menge.GetValueOrDefault()
            }));
            return res;
        }

        public static SeriennummernEintragCollection ToSerienNummernEintragCollection(this IEnumerable<MdeBelegPositionReferenzSn> serien)
        {
            var res = new SeriennummernEintragCollection();
            // Only the serial number is copied to each entry.
            serien.ForEach(s => res.Add(new SeriennummernEintrag
            {
                Seriennummer = s.Seriennummer,
            }));
            return res;
        }
    }
}
