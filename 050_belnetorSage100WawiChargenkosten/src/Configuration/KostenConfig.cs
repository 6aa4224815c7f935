/*
 * Reads the Mandant's batch-price settings once, in the constructor, into read-only properties.
 * Later changes to those Mandant properties are therefore not seen by an existing instance, and
 * only EkEinzelpreisOverwrite can be set afterwards. The per-area 0/1 factors are not cached:
 * GetBerechnungConfig asks BerechnungConfigData each time, and that rereads the properties.
 */
using belnetor.Sage100.Wawi.Chargenkosten.Configuration;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Chargenkosten.Configuration
{
    public class KostenConfig
    {
        /// <summary>
        /// Kept so that GetBerechnungConfig can pass the same Mandant on to BerechnungConfigData.
        /// </summary>
        private readonly Mandant _man;
        public ChargenkostenEnum.ChargenBerechnungPreis ChargenBerechnungPreis { get; }
        public ChargenkostenEnum.ChargenpreisBerechnungsmodus BerechnungModusVk { get; }
        public ChargenkostenEnum.ChargenpreisBerechnungsmodus BerechnungsmodusPps { get; }
        public bool UpdateLagerbuchungPps { get; }
        public bool UpdateLagerbestaendePps { get; }

        public int LevelsUp { get; }
        public int LevelsDown { get; }

        public string DifferenzKostenLieferantPps { get; }

        public bool LagerkorrekturenDurchZugangEntnahme { get; }

        public bool EkEinzelpreisOverwrite { get; set; }

        public bool CalculateAuftragByFertigmeldung { get; }
        public bool ReadFaZusatzkosten { get; }

        public KostenConfig(Mandant man)
        {
            _man = man;
            // The stored number is cast directly, so 0, 1 and 2 become MittlererEk,
            // KalkulatorischerEk and LetzterEk.
            ChargenBerechnungPreis = (ChargenkostenEnum.ChargenBerechnungPreis)_man.PropertyManager.PropertiesAllUsers.GetInt16((int)MandantenProps.abaManPropChargen.ChargenpreisBerechnungPreis);

            LevelsUp = ConversionHelper.ToInt32(_man.PropertyManager.GetValue((int)MandantenProps.abaManPropChargen.ChargenpreisAnzahlEbenenKalkOben));
            LevelsDown = ConversionHelper.ToInt32(_man.PropertyManager.GetValue((int)MandantenProps.abaManPropChargen.ChargenpreisAnzahlEbenenKalkUnten));

            LevelsUp = ConversionHelper.ToInt32(_man.PropertyManager.GetValue((int)MandantenProps.abaManPropChargen.ChargenpreisAnzahlEbenenKalkOben));
            LevelsDown = ConversionHelper.ToInt32(_man.PropertyManager.GetValue((int)MandantenProps.abaManPropChargen.ChargenpreisAnzahlEbenenKalkUnten));
            // Negative level counts are treated as 0, so both properties are never below 0 after
            // construction.
            if (LevelsUp < 0) LevelsUp = 0;
            if (LevelsDown < 0) LevelsDown = 0;

            // LevelsDown becomes a count that includes the upper levels. With LevelsUp 2 and
            // LevelsDown 3 it ends at 5, while LevelsDown 0 stays 0 whatever LevelsUp is.
            if (LevelsDown > 0)
                LevelsDown = LevelsDown + LevelsUp;

            UpdateLagerbuchungPps = ConversionHelper.ToBoolean(_man.PropertyManager.GetValue((int)MandantenProps.abaManPropChargen.ChargenpreisInEinstandspreisLagerbuchung));
            UpdateLagerbestaendePps = ConversionHelper.ToBoolean(_man.PropertyManager.GetValue((int)MandantenProps.abaManPropChargen.ChargenpreisInEinzelpreisBestand));

            LagerkorrekturenDurchZugangEntnahme = ConversionHelper.ToBoolean(_man.PropertyManager.GetValue((int)MandantenProps.abaManPropChargen.LagerkorrekturenDurchZugangEntnahme));

            DifferenzKostenLieferantPps = ConversionHelper.ToString(_man.PropertyManager.GetValue((int)MandantenProps.abaManPropChargen.DifferenzkostenKostenRueckmeldungLieferant));

            // Reads the same setting that BerechnungConfigData.GetBerechnungsMode reads for
            // Verkauf, cast to the enum in the same way.
            BerechnungModusVk = (ChargenkostenEnum.ChargenpreisBerechnungsmodus)ConversionHelper.ToInt16(_man.PropertyManager.GetValue((int)MandantenProps.abaManPropChargen.ChargenpreisVerkaufRoherloesBerechnung));
            BerechnungsmodusPps = (ChargenkostenEnum.ChargenpreisBerechnungsmodus)ConversionHelper.ToInt16(_man.PropertyManager.GetValue((int)MandantenProps.abaManPropChargen.ChargenpreisPpsPreisBerechnung));

            EkEinzelpreisOverwrite = ConversionHelper.ToBoolean(_man.PropertyManager.GetValue((int)MandantenProps.abaManPropChargen.UseChargenEinzelpreisOverwrite, false, true));

            CalculateAuftragByFertigmeldung = ConversionHelper.ToBoolean(_man.PropertyManager.GetValue((int)MandantenProps.abaManPropChargen.ChargenpreisKalkBeiFertigmeldung));

            // ReadFaZusatzkosten keeps its default false unless the sales or the stock
            // Zusatzkosten flag is set. For example, only the Lager flag on still gives true.
            if (ConversionHelper.ToBoolean(_man.PropertyManager.GetValue((int)MandantenProps.abaManPropChargen.ChargenpreisVkZusatzkosten)) ||
                ConversionHelper.ToBoolean(_man.PropertyManager.GetValue((int)MandantenProps.abaManPropChargen.ChargenpreisLagerZusatzkosten)))
                ReadFaZusatzkosten = true;
        }


        /// <summary>
        /// Returns a new config on each call, built from the Lager or the Verkauf property set
        /// depending on the mode passed in.
        /// </summary>
        public BerechnungConfig GetBerechnungConfig(ChargenkostenEnum.BerechnungConfigMode berechnungConfigMode)
        {
            return BerechnungConfigData.GetConfig(_man, berechnungConfigMode);
        }
    }
}
