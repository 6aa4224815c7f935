// Stand-in for the Renlarex host: a document stored in the DMS archive (Renlarex.Shared.DMS14.ArchiveDocument).
namespace Renlarex.Shared.DMS14
{
    public class ArchiveDocument
    {
        public string DmsID { get; set; }
        public string FileName { get; set; }
    }
}
