namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.AppDesigner
{
    /// <summary>
    /// Names of the AppDesigner search classes of the batch analyses, in the form of 040's constants.
    /// </summary>
    public class AppDesignerConstants
    {
        public struct AppDesignerSuchklassen
        {
            public struct RenrozoQsAnalysen
            {
                public static string ClsAnalysenMerkmale = "clsAnalysenMerkmale.RENROZO.QS";
            }
        }
    }
}
