/*
 * Holds one weight factor per cost type for the batch cost calculation, each starting at 1, and
 * can put all of them back to 1 when their total is not positive.
 */
#region Using


#endregion

namespace belnetor.Sage100.Wawi.Chargenkosten.Configuration
{
 public   class BerechnungConfig
    {
        /// <summary>
        /// Wenn alle Faktoren 0 sind, kommt's zu unerwünschten Ergebnissen. Deshalb besser alle auf 1 zu setzen.
        /// </summary>
        public void SetDefaultIfNothingDefined()
        {
            // Leaves the factors untouched as soon as their sum is positive, so a configuration
            // with some factors at 0 is kept as it is.
            if (AnyFactorDefined())
            {
                return;
            }
            FactorAP = 1;
            FactorAPL = 1;
            FactorFF = 1;
            FactorKO = 1;
            FactorMA = 1;
            FactorSS = 1;
            FactorSSLO = 1;
            FactorVS = 1;
            FactorWZ = 1;
            FactorZk = 1;
            FactorMan = 1;
        }

        public bool AnyFactorDefined()
        {
            // The shorts are added as int, so the sum cannot overflow; a negative factor can
            // cancel others, e.g. 2 and -2 with the rest at 0 sum to 0 and count as nothing
            // defined.
            var sumFaktoren = FactorAP + FactorAPL + FactorFF + FactorKO + FactorMA + FactorSS + FactorSSLO + FactorVS + FactorWZ + FactorZk + FactorMan;
            return (sumFaktoren > 0);
        }

        public short FactorAP { get; set; } = 1; //Arbeitsplatzkosten

        public short FactorAPL { get; set; } = 1;  //Lohnkosten des Arbeitsplatzes

        public short FactorFF { get; set; } = 1;  //Fremdfertigungskosten
        public short FactorKO { get; set; } = 1;  //Kosten

        public short FactorMA { get; set; } = 1;  //Material

        public short FactorSS { get; set; } = 1;   //Stillstandkosen

        public short FactorSSLO { get; set; } = 1;  //Stillstandkostenlohn

        public short FactorVS { get; set; } = 1;   //Verschnitt

        public short FactorWZ { get; set; } = 1;  //Werkzeugkosten

        public short FactorZk { get; set; } = 1;  //Zusatzkosten

        public short FactorMan { get; set; } = 1;  //IstKostenManuell
    }
}
