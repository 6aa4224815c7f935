using System;
using System.Linq;
using belnetor.Mde;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Mde.Freigabe.Helpers
{
    /// <summary>
    /// Release lookups: the reference type of a capture type (the ReferenzTyp column of the MDE
    /// documents: VK, EK, FA) and the MDE target document types a release goes to.
    /// </summary>
    public static class FreigabeHelper
    {
        /// <summary>
        /// 4000 sales "VK", 4100 purchase "EK", 7 production "FA"; the long and the short form are
        /// the same column value.
        /// </summary>
        public static string GetReferenzTyp(short erfassungsart, bool shortValue = false)
        {
            switch (erfassungsart)
            {
                case 4000:
                    return "VK";
                case 4100:
                    return "EK";
                case Constants.ErfassungsartProduktion:
                    return "FA";
                default:
                    throw new ArgumentOutOfRangeException(nameof(erfassungsart), erfassungsart, "Erfassungsart für Belegfreigabe unbekannt");
            }
        }

        /// <summary>
        /// The active MDE target document types (IstSollBeleg) of a reference type: sales, purchase
        /// or production document types.
        /// </summary>
        public static string[] GetFreigabeMdeBelegartenDestination(Mandant man, string referenzTyp)
        {
            var belegarten = MdeBelegartData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), false).Values
                .Where(b => b.Aktiv && b.IstSollBeleg);
            switch ((referenzTyp ?? "").ToUpper())
            {
                case "VK":
                    belegarten = belegarten.Where(b => b.IstVKBeleg);
                    break;
                case "EK":
                    belegarten = belegarten.Where(b => b.IstEKBeleg);
                    break;
                case "FA":
                    belegarten = belegarten.Where(b => b.IstPPS);
                    break;
                default:
                    return new string[0];
            }
            return belegarten.Select(b => b.Kennzeichen).ToArray();
        }
    }
}
