/*
 * Declares two short-backed enums whose members are numbered 0 and 1.
 */
namespace belnetor.Sage100.Wawi.VerpackVerordnung;

public enum StatistikMode : short
{
    OhneStatistik = 0,
    MitStatistik = 1
}

public enum EinsatzMengeMode : short
{
    FaBelegePositionenMenge = 0,
    WareinsatzMenge = 1
}
