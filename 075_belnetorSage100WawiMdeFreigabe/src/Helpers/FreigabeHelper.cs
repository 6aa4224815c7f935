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

        /// <summary>
        /// The MDE target document types of a release of one ERP document (077's release dialog): those the
        /// active release settings name for its document type (BelegartOLQuelle -> BelegartMdeZiel), else all
        /// target types of the reference type. The settings carry no release reason, so the reason narrows nothing.
        /// </summary>
        public static string[] GetFreigabeMdeBelegartenDestination(Mandant man, string referenzTyp, string belegkennzeichen, string freigabeGrund)
        {
            var alle = GetFreigabeMdeBelegartenDestination(man, referenzTyp);
            var konfiguriert = GenericDeviceDapper.Query<string>(man.MainDevice,
                "select distinct BelegartMdeZiel from abaMdeBelegartenFreigabeEinstellungen with(readuncommitted) where Mandant = @manId and BelegartOLQuelle = @belegkennzeichen and isnull(Aktiv, 0) = -1 and BelegartMdeZiel is not null",
                new { manId = man.Id, belegkennzeichen }).Where(k => alle.Contains(k)).ToArray();
            return konfiguriert.Length > 0 ? konfiguriert : alle;
        }

        /// <summary>Whether an MDE target document (not yet processed, when asked) already stands for the ERP document.</summary>
        public static bool MdeFreigabeVorhanden(Mandant man, string referenzTyp, int belId, int belPosId, string mdeBelegkennzeichen, bool notVerarbeitet)
            => BelegFreigabeData.GetAbfBelIdsWithMdeSollbelege(man, new[] { belId }, referenzTyp, mdeBelegkennzeichen, notVerarbeitet).Any();

        /// <summary>
        /// A release of the ERP document is valid when it has an MDE target document type to go to; a release
        /// that runs after the document's save passes without one (the document is then not released).
        /// </summary>
        public static bool ValidateFreigabe(Mandant man, string referenzTyp, string belegkennzeichen, string referenzPostensatz, bool freigabeProcessAfterSave)
            => freigabeProcessAfterSave || GetFreigabeMdeBelegartenDestination(man, referenzTyp, belegkennzeichen, referenzPostensatz).Length > 0;
    }
}
