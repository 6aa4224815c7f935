/*
 * Loads and saves a planning stack (Dispostapel) and its positions through DispostapelData, always
 * on the mandant's main device connection and its current transaction.
 */
using belnetor.Disposition.Dispostapel;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Disposition.Helpers
{
    public static class DispostapelHelper
    {
        public static DispostapelItem LoadDispostapel(Mandant man, string stapelkennung)
        {
            return DispostapelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, stapelkennung);
        }

        /// <summary>
        /// Positions with a quantity above zero are saved and all others deleted; the header is
        /// saved if any position remains positive and deleted otherwise. Quantities 5 and 0 save
        /// the first position, delete the second and save the header; all zeros, or an empty list,
        /// delete the header too.
        /// </summary>
        public static void SaveDispostapel(Mandant man, DispostapelItem dispostapel)
        {
            foreach (DispostapelPositionItem dispostapelpos in dispostapel.Positionen)
            {
                if (dispostapelpos.Menge > 0)
                    SaveDispostapelPosition(man, dispostapelpos);
                else
                    DeleteDispostapelPosition(man, dispostapelpos);
            }

            if (dispostapel.Positionen.Exists(p => p.Menge > 0))
            {
                DispostapelData.Save(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), dispostapel);
            }
            else
            {
                DispostapelData.Delete(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), dispostapel);
            }
        }

        private static void SaveDispostapelPosition(Mandant man, DispostapelPositionItem dispostapelpos)
        {
            DispostapelData.SavePosition(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), dispostapelpos);
        }

        private static void DeleteDispostapelPosition(Mandant man, DispostapelPositionItem dispostapelpos)
        {
            DispostapelData.DeletePosition(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), dispostapelpos);
        }
    }
}
