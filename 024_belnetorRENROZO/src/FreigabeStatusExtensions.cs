/*
 * Translates a FreigabeStatusCommand into the shared FreigabeStatus enum.
 */
using belnetor.RENROZO.Properties;

namespace belnetor.RENROZO
{
    public static class FreigabeStatusExtensions
    {
        public static belnetor.Shared.FreigabeStatus ToFreigabeStatusEnum(this FreigabeStatusCommand command)
        {
            switch (command)
            {
                // Unbekannt, Unbeprobt and any value not listed here all map to Inspektion.
                // Gesperrt, Freigegeben and Sonderfreigabe each map to the status of the same
                // name.
                case FreigabeStatusCommand.Unbekannt:
                case FreigabeStatusCommand.Unbeprobt:
                    return belnetor.Shared.FreigabeStatus.Inspektion;
                case FreigabeStatusCommand.Gesperrt:
                    return belnetor.Shared.FreigabeStatus.Gesperrt;
                case FreigabeStatusCommand.Freigegeben:
                    return belnetor.Shared.FreigabeStatus.Freigegeben;
                case FreigabeStatusCommand.Sonderfreigabe:
                    return belnetor.Shared.FreigabeStatus.Sonderfreigabe;
                default:
                    return belnetor.Shared.FreigabeStatus.Inspektion;
            }
        }
    }
}
