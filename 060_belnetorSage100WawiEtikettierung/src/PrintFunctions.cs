/*
 * Formats the client's own address for printing, found through its address reference of type
 * "Mandant".
 */
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Etikettierung
{
    public static class PrintFunctions
    {

		/// <summary>
		/// Mode 0 returns one line "Name1 - street - postcode town" built from the delivery fields.
		/// Mode 1 returns the text built by AdressFormatter.Format with format code 3. Any other
		/// mode, a missing reference or a missing address gives an empty string.
		/// </summary>
		public static string GetMandantenAnschrift(Mandant man, short mode)
        {
            QueryParameterList queryParameterList = new QueryParameterList();
            queryParameterList.AddClauseParameter("Mandant", (object)man.Id);
            queryParameterList.AddClauseParameter("Verweis", (object)"Mandant");
            AdressenverweiseItem item = man.MainDevice.Entities.Adressenverweise.GetItem(queryParameterList);
            if (item == null)
                return string.Empty;

            AdressenItem item1 = man.MainDevice.Entities.Adressen.GetItem(item.Adresse, man.Id);
            if (item1 == null)
                return string.Empty;

            string str = string.Empty;
            switch (mode)
            {
                case 0:
                    str = string.Format("{0} - {1} - {2} {3}", item1.Name1Value, item1.LieferStrasseValue, item1.LieferPLZValue, item1.LieferOrtValue);
                    break;
                    case 1:
                    str = man.AdressManager.AdressFormatter.Format((short)3, string.Empty, item1.Name1Value, string.Empty, string.Empty, string.Empty, item1.LieferStrasseValue, string.Empty, item1.LieferPLZValue, item1.LieferOrtValue, false);
                    break;
            }
            return str;
        }
    }
}
