namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Bestand
{
    /// <summary>An analysis characteristic a customer requires of an article's batches (abaArtikelAnalysenMerkmaleKto with the
    /// type of abaAnalysenMerkmale): the tolerance is a number or a date as the type says.</summary>
    public class AnalyseMerkmal
    {
        public int MerkmalId { get; set; }
        public object ToleranzAbsolutMin { get; set; }
        public object ToleranzAbsolutMax { get; set; }
        public short? Type { get; set; }
    }
}
