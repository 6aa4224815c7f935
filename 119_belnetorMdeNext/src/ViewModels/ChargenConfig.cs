/*
 * Turns an article's user-defined fields into batch rules and derives a default batch number and
 * best-before date from them. FromArtikel builds the config, and ChargeNewViewModel then calls
 * CalculateChargenummer and CalculateVerfallsdatum to prefill empty values.
 */
using System;
using System.Data.Common;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    public class ChargenConfig
    {
        public bool ChargeManualInputRequired { get; set; }
        public bool ChargenummerAuto { get; set; }
        public bool ChargenummerExternRequired { get; set; }
        public bool MhdRequired { get; set; } 
        public bool MhdManualInputRequired { get; set; }
        /// <summary>
        /// m, w, d, h, n
        /// </summary>
        public string MhdMe { get; set; }        
        public int? MhdPeriod { get; set; }
        /// <summary>
        /// Vorlage-MHD
        /// </summary>
        public DateTime? MhdVorlage { get; set; }

        /// <summary>
        /// Without RVB a fixed config is returned that requires a date but nothing else, leaving
        /// ChargenummerAuto false and MhdMe, MhdPeriod and MhdVorlage unset.
        /// </summary>
        public static ChargenConfig FromArtikel(ArtikelItem artItem)
        {
            if (DatabaseState.HasRvb == false)
            {
                return new ChargenConfig()
                {
                    ChargeManualInputRequired = false,
                    ChargenummerExternRequired = false,
                    MhdRequired = true, //Lebensmittel
                    MhdManualInputRequired = false 
                };
            }
            
            var c = new ChargenConfig();            
            // A rule value of null or 0 turns automatic numbering off; any other value turns it
            // on.
            c.ChargenummerAuto = (artItem.UserDefinedFields["USER_ChargennummerRegel"].GetValue<int>() ?? 0) != 0;
            c.ChargenummerExternRequired = artItem.UserDefinedFields["USER_IstExterneChargeNotwendig"].GetValue<bool>() ?? false;
            c.MhdRequired = !(artItem.UserDefinedFields["USER_IstChargeOhneMHD"].GetValue<bool>() ?? false);
            var tmpManuell = artItem.UserDefinedFields["USER_MHDManuelleEingabe"].GetValue<short>();
            // Only the value -1 means manual date entry; null, 0 or any other value gives false.
            c.MhdManualInputRequired = (tmpManuell == -1 ? true : false);
            c.MhdMe = artItem.UserDefinedFields["USER_MHDME"].Value?.ToString();
            c.MhdPeriod = artItem.UserDefinedFields["USER_MHD"].GetValue<int>();
            c.MhdVorlage = artItem.UserDefinedFields["USER_MHDVorlage"].GetValue<DateTime>();
            return c;
        }


        public string CalculateChargenummer(int autoCounter)
        {
            // The angle brackets mark a placeholder that ChargeNewViewModel does not look up in
            // stock; counter 3 gives "<", the Automatisch text, then "#3>".
            if (ChargenummerAuto)
                return $"<{AppResources.Automatisch}#{autoCounter}>";
            return null;
        }

        
        /// <summary>
        /// Checks run in order: no date kept, manual entry, unit without period, no unit (template
        /// date), and only then the unit code.
        /// </summary>
        public DateTime? CalculateVerfallsdatum()
        {

            //MHD wird nicht geführt            
            if(!MhdRequired)
                return null;

            //MHD wir manuell eingegeben
            if(MhdManualInputRequired)
                return null;

            //MHD-Periode nicht angegeben
            if(!MhdPeriod.HasValue && !string.IsNullOrWhiteSpace(MhdMe))
                return null;

            //Wenn "USER_MHDME" nicht gesetzt ist dann gilt "USER_MHDVorlage" als Mindesthaltbarkeitsdatum
            if (string.IsNullOrWhiteSpace(MhdMe))
                return MhdVorlage;
            // Matching ignores case and adds the period to the current date and time; "W" with
            // period 2 gives now plus 14 days, and an unknown code falls back to MhdVorlage.
            switch (MhdMe.ToLower())
            {
                case "m":
                    return DateTime.Now.AddMonths(MhdPeriod ?? 0);
                case "w":
                    return DateTime.Now.AddDays((MhdPeriod ?? 0) * 7);
                case "d":
                    return DateTime.Now.AddDays(MhdPeriod ?? 0);
                case "h":
                    return DateTime.Now.AddHours(MhdPeriod ?? 0);
                case "n":
                    return DateTime.Now.AddMinutes(MhdPeriod ?? 0);
            }

            //Fallback:
            return MhdVorlage;
            
        }  

       
    }
}
