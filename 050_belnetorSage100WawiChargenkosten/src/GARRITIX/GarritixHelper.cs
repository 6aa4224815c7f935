/*
 * Returns an AbaGarritixListId member's name as the definition list name; an undefined value
 * yields its number as text.
 */
using belnetor.Sage100.Wawi.Chargenkosten.Configuration;

namespace belnetor.Sage100.Wawi.Chargenkosten.GARRITIX
{
    public class GarritixHelper
    {
        public static string GetDefinitionListname(ChargenkostenEnum.AbaGarritixListId garritixListId)
        {
            return garritixListId.ToString();
        }
    }
}
