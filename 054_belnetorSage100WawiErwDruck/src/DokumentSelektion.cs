/*
 * Chooses whether all documents, the first one or the last one is used.
 */
namespace belnetor.Sage100.Wawi.ErwDruck
{
    public enum DokumentSelektion
    {
        AlleDokumente = 1,
        ErstesDokument,
        LetztesDokument,
    }
}
