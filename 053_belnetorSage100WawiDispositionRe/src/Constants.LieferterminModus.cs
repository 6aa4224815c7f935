/*
 * Gives both delivery-date modes explicit integers, so reordering members changes no value.
 */
namespace belnetor.Sage100.Wawi.Disposition.RealTimeData
{
    public static partial class Constants
    {
        public enum MengenaufteilungLieferterminModus
        {
            BelegLiefertermin = 0,
            PositionLiefertermin = 1,
        }
    }
}
