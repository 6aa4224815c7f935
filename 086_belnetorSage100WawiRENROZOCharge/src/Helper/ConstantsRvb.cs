namespace belnetor.Sage100.Wawi.RENROZO
{
    /// <summary>
    /// Constants of the RENROZO modules: the licence ids (security apps) their checks and licence dialogs name, the
    /// values of the Office Line RENROZO base (131 abaEnum.SECURITY_APPS); the batch generator and the release buttons
    /// come under batch and pallet management.
    /// </summary>
    public static class ConstantsRvb
    {
        public static class Lizenzierung
        {
            public enum SecurityApps : short
            {
                Palettenverwaltung = 37,
                Chargenverwaltung = 38,
                Palettenetikettierung = 39,
                Ladungstraegerkonten = 66,
                Seriennummernverwaltung = 92,
                Chargengenerator = Chargenverwaltung,
                WawiRvbButtonChargenfreigabe = Chargenverwaltung,
                WawiRvbPalettenfreigabe = Palettenverwaltung
            }
        }
    }
}
