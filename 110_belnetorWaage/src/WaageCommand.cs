/*
 * Defines the commands a client can ask of a scale and the request that carries one, along with
 * print, memo, tare, counting and document-position data.
 */
namespace belnetor.Waage.Core;

/// <summary>
/// Unknown is the first member and therefore value 0, which is the value a request's Command holds
/// when it is never set.
/// </summary>
public enum WaageCommand
{
    Unknown,
    InitWaage,
    Wiegen,
    Zuwiegen,
    Zaehlen,
    ReferenzAnzahl,
    Tara,
    Tarieren,
    OpenWaageStatus,
    SendTransfer
}

/// <summary>
/// A scale command as the mobile client sends it to the server.
/// </summary>
public class WaageCommandRequest
{
    public string ConnectionName { get; set; }
    public int WaageId { get; set; }
    public WaageCommand Command { get; set; }
    public bool WithPrint { get; set; }
    public int ProtocolId { get; set; }
    public string Memo { get; set; }
    public bool WithMemo { get; set; }
    public string MachineId { get; set; }
    public long MdeBelId { get; set; }
    public int MdeBelPosId { get; set; }
    public decimal TaraGewicht { get; set; }
    public int ReferenzAnzahl { get; set; }
    public string ReferenzGewichtId { get; set; }
}
