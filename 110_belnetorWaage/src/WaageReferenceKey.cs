/*
 * Links a log record to a document of one reference kind by main and detail id.
 */
namespace belnetor.Waage.Core;

public class WaageReferenceKey
{
    public int ProtokollId { get; set; }
    public Constants.WiegungReferenceType ReferenzTyp { get; set; }
    public int ReferenzHauptId { get; set; }
    public int ReferenzDetalliertId { get; set; }
}
