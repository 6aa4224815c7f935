// Stand-in for the Renlarex host: address helpers of the merchandise management (Renlarex.OfficeLine.Wawi.Tools.AdressHelper).
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Wawi.Tools
{
    public static class AdressHelper
    {
        /// <summary>The letter salutation of an address: its Anrede and Name1 (ELBELORAdressen); empty when there is no such address.</summary>
        public static string GetBriefanrede(Mandant man, int adresse)
        {
            var where = "Mandant = " + man.Id + " AND Adresse = " + adresse;
            if (man.MainDevice.Lookup.RowCount("*", "ELBELORAdressen", where) == 0) return string.Empty;
            var anrede = ConversionHelper.ToString(man.MainDevice.Lookup.GetString("Anrede", "ELBELORAdressen", where));
            var name = ConversionHelper.ToString(man.MainDevice.Lookup.GetString("Name1", "ELBELORAdressen", where));
            return (anrede + " " + name).Trim();
        }
    }
}
