/*
 * Builds a PpsRmConfig from mandant properties, converting each raw value and turning the
 * allowed-release setting into the list of release states that withdrawal accepts.
 */
using System.Collections.Generic;
using belnetor.Shared.Tools;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using belnetor.Shared;
namespace belnetor.Sage100.Wawi.RENROZO.Paletten.Pps
{
    public class PpsRmData
    {
        public static PpsRmConfig GetConfig(Mandant man)
        {
            // AllLager is true only when the property text, uppercased, equals ALL, so "all" and
            // "All" count as well.
            var config = new PpsRmConfig
            {
                AllLager = ConversionHelper.ToString(man.PropertyManager.GetValue(250203960)).ToUpper() == "ALL",
                PalettenEntnahmeMode = EnumConverter.Convert<belnetor.RENROZO.Paletten.PalettenEntnahmeMode>(ConversionHelper.ToInt16(man.PropertyManager.GetValue(250203959))),
                EntnahmeOhneNveZulaessig = ConversionHelper.ToBoolean(man.PropertyManager.GetValue(250203972)),
                FreigabeStatus = new List<FreigabeStatus>()
            };

            // FreigabeStatus starts empty, and a setting that matches none of the three cases
            // leaves it empty.
            var toSelect = EnumConverter.Convert<FreigabeStatusZulaessig>(ConversionHelper.ToInt16(man.PropertyManager.GetValue(250203975)));
            switch (toSelect)
            {
                // All admits every listed state, including None and Gesperrt.
                case FreigabeStatusZulaessig.All:
                    config.FreigabeStatus.AddRange(new List<FreigabeStatus>() {
                        Shared.FreigabeStatus.None,
                        Shared.FreigabeStatus.Gesperrt,
                        Shared.FreigabeStatus.Freigegeben,
                        Shared.FreigabeStatus.Sonderfreigabe,
                      });
                    break;
                case FreigabeStatusZulaessig.Freigegeben:
                    config.FreigabeStatus.AddRange(new List<FreigabeStatus>() {
                        Shared.FreigabeStatus.Freigegeben,
                    });
                    break;
                case FreigabeStatusZulaessig.FreigegebenSonderfreigabe:
                    config.FreigabeStatus.AddRange(new List<FreigabeStatus>() {
                        Shared.FreigabeStatus.Freigegeben,
                        Shared.FreigabeStatus.Sonderfreigabe
                    });
                    break;
            }

            return config;
        }
    }
}
