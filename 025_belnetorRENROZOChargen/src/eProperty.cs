namespace belnetor.RENROZO.Chargen
{
    /// <summary>
    /// Company property ids (MandantPropertyManager) of the central batch-number settings.
    /// </summary>
    public enum eProperty
    {
        ChargenKlasseZentral = 250203832,
        NoCommonChageClassname = 250203833,
        ChargenPrefixZentral = 250203834,
        ChargenSuffixZentral = 250203835
    }
}
