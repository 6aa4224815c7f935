namespace belnetor.Sage100.Wawi.Mde.Freigabe
{
    /// <summary>
    /// Sets what triggers an automatic release: nothing, saving the document, or a release job.
    /// </summary>
    public enum BelegfreigabeAutomatischModus
        : short
    {
        None = 0,
        BelegSpeichern = 1,
        FreigabeJob = 2,
        // names of the release macros (077) and the release tasks (006)
        KeineAutomatik = None,
        Zwischenspeicher = BelegSpeichern,
        FreigabeTrySemaphore = FreigabeJob
    }
}
