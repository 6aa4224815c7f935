namespace belnetor.Sage100.Integration.Print.Services
{
    public class PrintEnum
    {
        /// <summary>
        /// Modus der Datenquelle: temporäre Tabelle ("t") oder Druckdatenquelle ("dts").
        /// </summary>
        public enum DataSourceModus
        {
            TemporaereTabelle = 1,
            PrintDataSource = 2
        }
    }
}
