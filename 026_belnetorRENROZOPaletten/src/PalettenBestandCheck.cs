namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// 1-3 cover NotInBestand and 4-6 InBestand, each in Warning, Error, Info order.
    /// </summary>
    public enum PalettenBestandCheck
    {
        NoMessage = 0,
        WarningMessageNotInBestand = 1,
        ErrorMessageNotInBestand = 2,
        InfoMessageNotInBestand = 3,
        WarningMessageInBestand = 4,
        ErrorMessageInBestand = 5,
        InfoMessageInBestand = 6,
        // names of 095: Yes/Warn check a taking from a pallet not in stock, YesZugang/WarnZugang a receipt onto one in stock
        Ignorieren = NoMessage,
        Fehler = ErrorMessageNotInBestand,
        Yes = ErrorMessageNotInBestand,
        Warn = WarningMessageNotInBestand,
        YesZugang = ErrorMessageInBestand,
        WarnZugang = WarningMessageInBestand,
        // names of 078 (MDE document types' PruefPalInBest)
        NichtPruefen = NoMessage,
        IgnoriereUnterschreitung = NoMessage,
        AbbruchWennKeinerDa = ErrorMessageNotInBestand
    }
}
