/*
 * Identifies a weighing slip print: record, scale, report, printer and label count.
 */
namespace belnetor.Waage.Core;

public class WiegescheinKey
{
    public int ProtokollId { get; set; }
    public int WaageId { get; set; }
    public string? Bericht { get; set; }
    public string? Drucker { get; set; }
    public short EtikettenAnzahl { get; set; }
}
