/*
 * Holds a requested Bedarfsdecker mode and a done flag that starts false.
 */
namespace belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic.BedarfsDecker
{
    public class BedarfsDeckerRequest
    {
        public Enums.BedarfsdeckerModus BedarfsdeckerModus { get; set; }
        public bool IstErledigt { get; set; } = false;
    }
}
