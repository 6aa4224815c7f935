/*
 * Holds one logged weighing as settable properties: the request and response text, the weights
 * read, the label-print flag, a memo, and the mobile document and position it belongs to.
 */
namespace belnetor.Waage.Core;

/// <summary>
/// One logged weighing (a row of abaWaageProtokoll).
/// </summary>
public class ProtokollItem
{
    public int ProtokollId { get; set; }
    public int WaageId { get; set; }
    public string Benutzer { get; set; }
    /// <summary>
    /// No initializer sets this property, so it is null until assigned.
    /// </summary>
    public GewichtLesenReply GewichtLesenReply { get; set; }
    public string Request { get; set; }
    public string Response { get; set; }
    public int ReferenceId { get; set; }
    public bool DruckEtikett { get; set; }
    public string Memo { get; set; }
    public string MachineId { get; set; }
    public long MdeBelId { get; set; }
    public int MdeBelPosId { get; set; }
}
