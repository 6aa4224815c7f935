/*
 * Builds a BerechnungConfig of 0/1 factors per cost area from Mandant properties, for either stock
 * (Lager) or sales (Verkauf) pricing. GetConfig is the entry point. It picks the Lager or Verkauf
 * reader, and each reader maps one boolean property per cost area onto a short factor. GetConfig
 * then calls SetDefaultIfNothingDefined on whatever object resulted. The Verkauf path first reads
 * the sales calculation mode through GetBerechnungsMode and skips the flags when that mode is
 * BerechnungVollstaendig; nothing is cached, so every call rereads the Mandant's properties.
 */
using belnetor.Sage100.Wawi.Chargenkosten.Configuration;
using System;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Chargenkosten.Configuration
{
    public static class BerechnungConfigData
    {
        /// <summary>
        /// Only the Verkauf mode has a stored setting; for Lager, or any other value, the result is
        /// BerechnungOhne and the Mandant is not touched. The stored number is cast straight to the
        /// enum, so -1 gives BerechnungVollstaendig and 1 gives BerechnungDetailliert.
        /// </summary>
        public static ChargenkostenEnum.ChargenpreisBerechnungsmodus GetBerechnungsMode(Mandant man, ChargenkostenEnum.BerechnungConfigMode mode)
        {
            if (mode == ChargenkostenEnum.BerechnungConfigMode.Verkauf)
                return (ChargenkostenEnum.ChargenpreisBerechnungsmodus)ConversionHelper.ToInt16(man.PropertyManager.GetValue((int)MandantenProps.abaManPropChargen.ChargenpreisVerkaufRoherloesBerechnung));
            return ChargenkostenEnum.ChargenpreisBerechnungsmodus.BerechnungOhne;
        }

        public static BerechnungConfig GetConfig(Mandant man, ChargenkostenEnum.BerechnungConfigMode berechnungConfigMode)
        {
            // Starts from an empty config, so a mode other than Lager or Verkauf still returns an
            // object that has passed through SetDefaultIfNothingDefined.
            var config = GetDefault();
            if (berechnungConfigMode == ChargenkostenEnum.BerechnungConfigMode.Lager)
                config = GetConfigForLager(man);
            if (berechnungConfigMode == ChargenkostenEnum.BerechnungConfigMode.Verkauf)
                config = GetConfigForVerkauf(man);

            // Runs on every path, including the empty config that the Verkauf reader returns in
            // full mode, so whatever that method fills in applies there too.
            config.SetDefaultIfNothingDefined();

            return config;
        }

        private static BerechnungConfig GetDefault()
        {
            return new BerechnungConfig();
        }

        private static BerechnungConfig GetConfigForVerkauf(Mandant man)
        {
            var mode = GetBerechnungsMode(man, ChargenkostenEnum.BerechnungConfigMode.Verkauf);
            // In full mode no flags are read and the caller gets the same fresh object GetDefault
            // returns. BerechnungOhne and BerechnungDetailliert both fall through to the flag
            // reading below.
            if (mode == ChargenkostenEnum.ChargenpreisBerechnungsmodus.BerechnungVollstaendig)
                return GetDefault();
            var config = new BerechnungConfig();
            // Each cost area gets 1 when its Vk property is true and 0 otherwise. For example,
            // Arbeitsplatz on and Werkzeug off gives FactorAP = 1 and FactorWZ = 0; the Kosten
            // flag comes from the property named PropChargenpreisVkKosten.
            config.FactorAP = Convert.ToInt16(man.PropertyManager.PropertiesAllUsers.GetBoolean((int)MandantenProps.abaManPropChargen.ChargenpreisVkArbeitsplatz) ? 1 : 0);
            config.FactorAPL = Convert.ToInt16(man.PropertyManager.PropertiesAllUsers.GetBoolean((int)MandantenProps.abaManPropChargen.ChargenpreisVkArbeitsplatzLohn) ? 1 : 0);
            config.FactorFF = Convert.ToInt16(man.PropertyManager.PropertiesAllUsers.GetBoolean((int)MandantenProps.abaManPropChargen.ChargenpreisVkFremdfertigung) ? 1 : 0);
            config.FactorKO = Convert.ToInt16(man.PropertyManager.PropertiesAllUsers.GetBoolean((int)MandantenProps.abaManPropChargen.PropChargenpreisVkKosten) ? 1 : 0);
            config.FactorMA = Convert.ToInt16(man.PropertyManager.PropertiesAllUsers.GetBoolean((int)MandantenProps.abaManPropChargen.ChargenpreisVkMaterial) ? 1 : 0);
            config.FactorSS = Convert.ToInt16(man.PropertyManager.PropertiesAllUsers.GetBoolean((int)MandantenProps.abaManPropChargen.ChargenpreisVkStillstand) ? 1 : 0);
            config.FactorSSLO = Convert.ToInt16(man.PropertyManager.PropertiesAllUsers.GetBoolean((int)MandantenProps.abaManPropChargen.ChargenpreisVkStillstandLohn) ? 1 : 0);
            config.FactorVS = Convert.ToInt16(man.PropertyManager.PropertiesAllUsers.GetBoolean((int)MandantenProps.abaManPropChargen.ChargenpreisVkVerschnitt) ? 1 : 0);
            config.FactorWZ = Convert.ToInt16(man.PropertyManager.PropertiesAllUsers.GetBoolean((int)MandantenProps.abaManPropChargen.ChargenpreisVkWerkzeug) ? 1 : 0);
            config.FactorZk = Convert.ToInt16(man.PropertyManager.PropertiesAllUsers.GetBoolean((int)MandantenProps.abaManPropChargen.ChargenpreisVkZusatzkosten) ? 1 : 0);
            // There is no separate property for manual costs: FactorMan copies FactorZk, so
            // turning the Zusatzkosten flag on also sets the manual factor to 1.
            config.FactorMan = config.FactorZk;

            return config;
        }

        private static BerechnungConfig GetConfigForLager(Mandant man)
        {
            // Unlike the Verkauf reader, this one checks no calculation mode and always reads the
            // ten Lager flags with the same true to 1, false to 0 mapping.
            var config = new BerechnungConfig();
            config.FactorAP = Convert.ToInt16(man.PropertyManager.PropertiesAllUsers.GetBoolean((int)MandantenProps.abaManPropChargen.ChargenpreisLagerArbeitsplatz) ? 1 : 0);
            config.FactorAPL = Convert.ToInt16(man.PropertyManager.PropertiesAllUsers.GetBoolean((int)MandantenProps.abaManPropChargen.ChargenpreisLagerArbeitsplatzLohn) ? 1 : 0);
            config.FactorFF = Convert.ToInt16(man.PropertyManager.PropertiesAllUsers.GetBoolean((int)MandantenProps.abaManPropChargen.ChargenpreisLagerFremdfertigung) ? 1 : 0);
            config.FactorKO = Convert.ToInt16(man.PropertyManager.PropertiesAllUsers.GetBoolean((int)MandantenProps.abaManPropChargen.ChargenpreisLagerKosten) ? 1 : 0);
            config.FactorMA = Convert.ToInt16(man.PropertyManager.PropertiesAllUsers.GetBoolean((int)MandantenProps.abaManPropChargen.ChargenpreisLagerMaterial) ? 1 : 0);
            config.FactorSS = Convert.ToInt16(man.PropertyManager.PropertiesAllUsers.GetBoolean((int)MandantenProps.abaManPropChargen.ChargenpreisLagerStillstand) ? 1 : 0);
            config.FactorSSLO = Convert.ToInt16(man.PropertyManager.PropertiesAllUsers.GetBoolean((int)MandantenProps.abaManPropChargen.ChargenpreisLagerStillstandLohn) ? 1 : 0);
            config.FactorVS = Convert.ToInt16(man.PropertyManager.PropertiesAllUsers.GetBoolean((int)MandantenProps.abaManPropChargen.ChargenpreisLagerVerschnitt) ? 1 : 0);
            config.FactorWZ = Convert.ToInt16(man.PropertyManager.PropertiesAllUsers.GetBoolean((int)MandantenProps.abaManPropChargen.ChargenpreisLagerWerkzeug) ? 1 : 0);
            config.FactorZk = Convert.ToInt16(man.PropertyManager.PropertiesAllUsers.GetBoolean((int)MandantenProps.abaManPropChargen.ChargenpreisLagerZusatzkosten) ? 1 : 0);
            // FactorMan again mirrors FactorZk, here taken from the Lager Zusatzkosten property.
            config.FactorMan = config.FactorZk;

            return config;
        }
    }
}
