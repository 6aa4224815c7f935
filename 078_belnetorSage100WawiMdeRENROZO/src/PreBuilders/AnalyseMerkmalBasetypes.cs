namespace belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders
{
    /// <summary>
    /// Base types of an analysis characteristic (abaAnalysenMerkmale.Type), by the numbers of
    /// belnetor.Shared.Data.UserDefinedFieldTypEnum that the batch analyses (087/088) store.
    /// </summary>
    public enum AnalyseMerkmalBasetypes : short
    {
        Text = 1,
        Datum = 5,
        Zahl = 7,
        Datum_Zeit = 9
    }
}
