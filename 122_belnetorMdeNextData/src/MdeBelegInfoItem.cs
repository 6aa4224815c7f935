/*
 * Gives a flattened view of an MDE document: FromMdeBeleg copies the header values of an MdeBeleg
 * one by one, then appends the info items built from every position that PositionenFlattern
 * yields. BelegStatus turns the stored IstVerarbeitet and Status numbers into one BelegStatus
 * value.
 */
using System.Collections.Generic;

namespace belnetor.Mde.Next.Data
{
    public class MdeBelegInfoItem
    {
        public short Mandant { get; set; }
        public string MachineID { get; set; }
        public int SessionID { get; set; }
        public long MdeBelID { get; set; }
        public string MdeBelegart { get; set; }
        public string Referenznummer { get; set; }
        public string BelegnummerELBELOR { get; set; }
        public short IstVerarbeitet { get; set; }
        public short? Status { get; set; }
        public string Empfaenger { get; set; }
        public string MdeFehler { get; set; }
        public string MdeWarnungen { get; set; }
        public BelegStatus BelegStatus
        {
            get 
            {
                // This branch covers a Status of null or 0, and any IstVerarbeitet other than -1,
                // except a Status of 1 with IstVerarbeitet 0, which is an error.
                // In it, only IstVerarbeitet equal to 0 means not processed, and every other
                // value, including 1, counts as processed.
                if (Status.GetValueOrDefault() == 0 || (IstVerarbeitet != -1 && (Status != 1 || IstVerarbeitet != 0)))
                {
                    // Status 0 with IstVerarbeitet -1 lands here too and gives Verarbeitet.
                    if (IstVerarbeitet == 0)
                        return BelegStatus.NichtVerarbeitet;
                    else
                        return BelegStatus.Verarbeitet;
                }
                else if ((int?)Status == 1 && IstVerarbeitet == 0)
                {
                    // Reached only for Status 1 with IstVerarbeitet 0. The final else covers a
                    // nonzero Status with IstVerarbeitet -1; for example, Status 2 with -1 gives
                    // Unknown.
                    return BelegStatus.Error;
                }
                else
                    return BelegStatus.Unknown;
            }
        }
        /// <summary>
        /// A null mdeBeleg throws NullReferenceException on the first property read.
        /// </summary>
        public static MdeBelegInfoItem FromMdeBeleg(MdeBeleg mdeBeleg)
        {
            MdeBelegInfoItem mdeBelegInfo = new MdeBelegInfoItem
            {
                Mandant = mdeBeleg.Mandant,
                MachineID = mdeBeleg.MachineID,
                SessionID = mdeBeleg.SessionID,
                MdeBelID = mdeBeleg.MdeBelID,
                MdeBelegart = mdeBeleg.MdeBelegart,
                Referenznummer = mdeBeleg.Referenznummer,
                BelegnummerELBELOR = mdeBeleg.BelegnummerELBELOR,
                IstVerarbeitet = mdeBeleg.IstVerarbeitet,
                Status = mdeBeleg.Status,
                Empfaenger = mdeBeleg.Empfaenger,
                MdeFehler = mdeBeleg.MdeFehler,
                MdeWarnungen = mdeBeleg.MdeWarnungen,
            };
            
            foreach(var position in mdeBeleg.PositionenFlattern())
            {
                // AddRange means one flattened position may add several info items, in the order
                // FromMdeBelegPosition returns them.
                mdeBelegInfo.Positionen.AddRange(MdeBelegPositionInfoItem.FromMdeBelegPosition(position));
            }

            return mdeBelegInfo;
        }
        /// <summary>
        /// Starts empty so FromMdeBeleg can append without creating the list.
        /// </summary>
        public List<MdeBelegPositionInfoItem> Positionen { get; set; } = new List<MdeBelegPositionInfoItem>();
    }
}
