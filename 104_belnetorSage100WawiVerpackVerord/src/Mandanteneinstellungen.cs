/*
 * Lists client-setting ids, which are cast to int as keys for PropertyManager.GetValue, and two
 * short-backed mode enums numbered from 0.
 */
namespace belnetor.Sage100.Wawi.VerpackVerordnung;

public enum Mandanteneinstellungen
{
    ErmittlungEinsatzmenge = 250207101,
    BasisPflegeVerpackInhaltsstoffe = 250207102,
    BelegartenVerpackungEinkauf = 250207103,
    BelegartenVerpackungVerkauf = 250207104,
}

public enum ErmittlungEinsatzmengeMode : short
{
    FaBelegePositionenMenge = 0,
    WareinsatzMenge = 1,
    FaBelegePositionenMengeOderWareinsatzMenge = 2,
}

public enum BasisPflegeVerpackInhaltsstoffeMode : short
{
    Artikelebene = 0,
    Verpackungsgruppenebene = 1,
}
