namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData
{
    // the container field prefix of the analysis characteristics' user fields (AnalysenMerkmaleDataContainer): "<alias>_<USER_field>"
    public static class Constants
    {
        public static class TableFields
        {
            public static class ViewAnalysenMerkmale
            {
                public const string ViewNameAlias = "abaAnalysenMerkmale";
            }
        }
    }
}
