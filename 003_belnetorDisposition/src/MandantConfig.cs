/*
 * Loads client settings from ELBELORMandanten into a MandantConfig. GetConfig reads every property
 * numbered 250200500–250200599 in one query and adds the two buffer-time properties from a second
 * query. It reads TerminierungNachWBZ through MandantPropertyManager, using WBZNachVerfuegbarkeit
 * as the default. It then copies the recognized values into the config, keeping defaults where a
 * property is missing or cannot be parsed.
 */
using belnetor.Shared.Data;
using Dapper;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.Disposition
{
    /// <summary>
    /// 9,10,15,16 über "Nicht dispositiv relevant"
    /// 12,18, 19 & 11 über neue Eigenschaften hinterlegen
    /// 14,17 über Hinweise
    /// </summary>
    public class MandantConfig
    {
        public BeruecksichtigungWbzQsz BeruecksichtigungWbzQsz { get; internal set; }
        public TerminierungNachWBZ TerminierungNachWBZ { get; internal set; }
        public short TerminierungVorPufferzeit { get; internal set; } = 0;
        public short TerminierungNachPufferzeit { get; internal set; } = 0;
        public string InaktiveArtikel { get; internal set; }
        public bool MhdAusschliessen { get; set; }
    }

    /// <summary>
    /// Dapper fills this class by matching the table's column names to these property names.
    /// </summary>
    internal class MandantProperty
    {
        public int Eigenschaft { get; set; }
        public short Jahr { get; set; }
        public short Mandant { get; set; }
        public string Bezeichnung { get; set; }
        public string Wert { get; set; }
        public short? Typ { get; set; }
        public bool Cache { get; set; }
        public int? Attribs { get; set; }
        public string PartnerId { get; set; }
    }

    internal static class MandantPropertiesData
    {
        public static MandantConfig GetConfig(IDbConnection conn, IDbTransaction trans, short manId)
        {
            MandantProperty prop = new MandantProperty();
            var manprops = GetMandantProperties(conn, trans, manId, 250200500, 250200599);
            // This second range covers 250207815–250207816, outside the first query's range, so
            // Add cannot hit a duplicate key.
            foreach (var item in GetMandantProperties(conn, trans, manId, ManProperties.TerminierungVorPufferzeit, ManProperties.TerminierungNachPufferzeit))
                manprops.Add(item.Key, item.Value);

            MandantConfig config = new MandantConfig();

            config.TerminierungNachWBZ = (TerminierungNachWBZ)MandantPropertyManager.GetShortValue(conn, trans, manId, ManProperties.TerminierungNachWBZ, (short)TerminierungNachWBZ.WBZNachVerfuegbarkeit);

            // Inaktive Artikel
            if (manprops.TryGetValue(ManProperties.InaktiveArtikel, out prop))
                config.InaktiveArtikel = prop.Wert;
            // Only the exact string "ja" sets the flag; "Ja" or "yes" leave it false.
            if (manprops.TryGetValue(ManProperties.MhdAusschliessen, out prop))
                config.MhdAusschliessen = prop.Wert == "ja";

            // Non-numeric or out-of-range text, such as "40000", fails short.TryParse and keeps
            // the default 0.
            if (manprops.TryGetValue(ManProperties.TerminierungVorPufferzeit, out prop) && short.TryParse(prop.Wert, out short min))
                config.TerminierungVorPufferzeit = min;
            if (manprops.TryGetValue(ManProperties.TerminierungNachPufferzeit, out prop) && short.TryParse(prop.Wert, out short max))
                config.TerminierungNachPufferzeit = max;

            return config;
        }

        public static Dictionary<int, MandantProperty> GetMandantProperties(IDbConnection conn, IDbTransaction trans, short manId, int min, int max)
        {
            // Only rows with PartnerId '*' are read. ToDictionary throws if two rows share the
            // same Eigenschaft.
            return conn.Query<MandantProperty>(
                    "select * from ELBELORMandanten where Mandant = @manId and Eigenschaft between @min and @max and PartnerId = '*'",
                    new { manId = manId, min = min, max = max }, trans).ToDictionary(i => i.Eigenschaft);
        }
    }
}
