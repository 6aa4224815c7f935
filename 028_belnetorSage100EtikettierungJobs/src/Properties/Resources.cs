// The strongly typed resources of this assembly (the .resx and its designer are not in the repository):
// the text of the progress meter, one property per key the code uses.
namespace belnetor.Sage100.Etikettierung.Jobs.Properties
{
    internal static class Resources
    {
        internal static string InfoProcessingPrintEtiketten => "Nicht gedruckte Etiketten werden gedruckt...";
    }
}
