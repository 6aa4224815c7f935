// Stand-in for the Renlarex host type Renlarex.OfficeLine.Pps.Ressourcenliste.RessourcenPosition: a line of an article's
// bill of resources (ELBELORPpsRessourcenPositionen) with its user-defined fields (USER_ columns), as RessourcenKopf.Init
// reads them (015 turns them into MDE positions).
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Pps.Ressourcenliste
{
    public class RessourcenPosition
    {
        public string RessourceTyp { get; set; }
        public string RessourceNummer { get; set; }
        public string PositionVariante { get; set; }
        public int AuspraegungsHandle { get; set; }
        public string Matchcode { get; set; }
        public decimal Menge { get; set; }
        public short MengeNks { get; set; }
        public decimal Umrechnungsfaktor { get; set; } = 1m;
        public string Lagermengeneinheit { get; set; }
        public decimal SollEinzelpreis { get; set; }
        public int PlatzHandle { get; set; }
        public UserDefinedFieldCollection UserProperties { get; } = new UserDefinedFieldCollection();

        /// <summary>The resource is itself an article with a bill of resources (type "RL").</summary>
        public bool IstRessourcenliste() => RessourceTyp == "RL";

        /// <summary>UserDefinedProperty(name) (VB): the value of a user field of the line.</summary>
        public object get_UserDefinedProperty(string name) => UserProperties[name]?.Value;
        public object UserDefinedProperty(string name) => get_UserDefinedProperty(name);

        internal static RessourcenPosition Read(IGenericReader r)
        {
            var p = new RessourcenPosition
            {
                RessourceTyp = r.GetString("RessourceTyp"),
                RessourceNummer = r.GetString("RessourceNummer"),
                PositionVariante = r.GetString("PositionVariante"),
                AuspraegungsHandle = r.GetInt32("AuspraegungID"),
                Matchcode = r.GetString("Matchcode"),
                Menge = r.GetDecimal("Menge"),
                MengeNks = r.GetInt16("MengeNks"),
                Umrechnungsfaktor = r.IsDBNull("Umrechnungsfaktor") ? 1m : r.GetDecimal("Umrechnungsfaktor"),
                Lagermengeneinheit = r.GetString("Lagermengeneinheit"),
                SollEinzelpreis = r.GetDecimal("SollEinzelpreis"),
                PlatzHandle = r.GetInt32("PlatzID")
            };
            for (int i = 0; i < r.FieldCount; i++)
            {
                string name = r.GetName(i);
                if (name.StartsWith("USER_", System.StringComparison.OrdinalIgnoreCase))
                    p.UserProperties.Add(new UserDefinedField(name, name, 0, false, null, true, null) { Value = r.GetValue(i) });
            }
            return p;
        }
    }
}
