/*
 * Bundles the inputs for looking up the next target position: tenant, current document and
 * position, article and variant, base quantity, storage place, shipping unit, batch, and
 * short-valued flags. A second machine, document and position triple identifies the target
 * document separately from the current one.
 */
namespace belnetor.MdeNext.Data;

public class NextSollPositionRequestItem
{
    public short Mandant { get; set; }
    public long MdeBelID { get; set; }
    public int MdeBelPosID { get; set; }

    public string Artikelnummer { get; set; }
    public int AuspraegungID { get; set; }

    public decimal MengeBasis { get; set; }

    public int LagerPlatzId { get; set; }

    /// <summary>
    /// These three fields reference the target document, not the current one.
    /// </summary>
    public string SollBelegMachineId { get; set; }
    public long SollBelegMdeBelId { get; set; }

    public int SollBelegMdeBelPosId { get; set; }

    public long Versandeinheit { get; set; }

    public short Belegjahr { get; set; }

    public string Charge { get; set; }

    public string MachineID { get; set; } = "";

    public short IgnorePos { get; set; }

    public short IgnoreArtikelLager { get; set; }

    public int MdeBelPosStId { get; set; }

    public string MdeErfasser { get; set; }

    public string MdeKennzeichen { get; set; }

    public short MultiPosVorschlag { get; set; }
}
