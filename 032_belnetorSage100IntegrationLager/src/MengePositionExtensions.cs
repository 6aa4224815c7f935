/*
 * Converts MengePositionItem data and its charge and serial items into stock positions and
 * entries, the opposite direction of ToMengePositionItem. The collection converters return an
 * empty collection for null input. Because of this, ToLagerPosition always produces non-null
 * charge and serial lists, even when the item has none.
 */
using Renlarex.OfficeLine.Wawi.LagerEngine;
using belnetor.Shared;

namespace belnetor.Sage100.Integration.Lager
{
    public static class MengePositionExtensions
    {
        public static SeriennummernEintrag ToSeriennummernEintrag(this SeriennummerPositionItem serienNr)
        {
            return new SeriennummernEintrag()
            {
                Seriennummer = serienNr.Seriennummer
            };
        }
        public static SeriennummernEintragCollection ToSeriennummernEintragCollection(this SeriennummerPositionItemCollection serien)
        {
            var ret = new SeriennummernEintragCollection();
            // A null source gives an empty collection, which ToLagerPosition relies on.
            if (serien == null) return ret;

            foreach (SeriennummerPositionItem ser in serien)
            {
                ret.Add(ser.ToSeriennummernEintrag());
            }

            return ret;
        }

        public static ChargenEintrag ToChargenEintrag(this ChargePositionItem charge)
        {
            return new ChargenEintrag()
            {
                Charge = charge.Charge,
                Menge = charge.Menge
            };
        }
        public static ChargenEintragCollection ToChargenEintragCollection(this ChargePositionItemCollection chargen)
        {
            var ret = new ChargenEintragCollection();
            // A null source gives an empty collection instead of null.
            if (chargen == null) return ret;

            foreach (ChargePositionItem charge in chargen)
            {
                ret.Add(charge.ToChargenEintrag());
            }

            return ret;
        }

        /// <summary>
        /// Only MengeBasis is set and Menge is not assigned, so a round trip through
        /// ToMengePositionItem and back keeps only the base quantity. Each call assigns a new GUID
        /// string as Kurzbezeichnung.
        /// </summary>
        public static LagerPosition ToLagerPosition(this MengePositionItem menge)
        {
            var ret = new LagerPosition()
            {
                MengeBasis = menge.MengeBasis,
                ChargenCollection = menge.Chargen.ToChargenEintragCollection(),
                SeriennummernEintraege = menge.Seriennummern.ToSeriennummernEintragCollection(),
                PlatzHandle = menge.LagerPlatzId,
                Kurzbezeichnung = System.Guid.NewGuid().ToString(),
            };
            return ret;
        }
    }
}
