namespace belnetor.Sage100.Wawi.RENROZO.Etikettierung.TableImport
{
    /// <summary>
    /// Codes of abaPalettenEtiketten.RueckmeldungTyp: how a row's feedback is to be posted
    /// (0 = as the job's mode says).
    /// </summary>
    public static class RueckmeldeApi
    {
        public static class ProductReTypes
        {
            public const short Amount = 1;
            public const short ChargeOrSerialNr = 2;
        }
    }
}
