/*
 * Chooses whether a document is printed or sent by e-mail.
 */
namespace belnetor.Sage100.Wawi.ErwDruck
{
    public enum DokumentModus
    {
        Druck = 1,
        Email,
    }
}
