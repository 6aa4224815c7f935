// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.ArtikelStuecklisteRepository
// (MainEntities.ArtikelStueckliste): reads ELBELORArtikelStueckliste.
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class ArtikelStuecklisteRepository
    {
        private readonly GenericDevice _device;
        public ArtikelStuecklisteRepository(GenericDevice device) { _device = device; }

        /// <summary>The elements of article <paramref name="stueckliste"/>'s bill of materials, in Sortierung order.</summary>
        public ArtikelStuecklisteSet GetList(string stueckliste, short mandant, bool readUncommitted)
        {
            var set = new ArtikelStuecklisteSet();
            var cmd = _device.GenericConnection.CreateSqlStringCommand("SELECT Stueckliste, Element, AuspraegungID, Menge, Sortierung FROM ELBELORArtikelStueckliste WHERE Mandant = @Mandant AND Stueckliste = @Stueckliste ORDER BY Sortierung");
            cmd.AppendInParameter("Mandant", typeof(short), mandant);
            cmd.AppendInParameter("Stueckliste", typeof(string), stueckliste);
            using (var r = cmd.ExecuteReader())
                while (r.Read())
                    set.Add(new ArtikelStuecklisteItem { Stueckliste = r.GetString("Stueckliste"), Element = r.GetString("Element"), AuspraegungID = r.GetInt32("AuspraegungID"), Menge = r.GetDecimal("Menge"), Sortierung = r.GetInt32("Sortierung") });
            return set;
        }

        /// <summary>The elements matching the clause (column = value, ANDed), 101.</summary>
        public System.Collections.Generic.List<ArtikelStuecklisteItem> GetList(QueryParameterList clause)
            => new EntityTable<ArtikelStuecklisteItem>(_device, "ELBELORArtikelStueckliste", "Mandant", "Stueckliste", "Sortierung").GetList(clause);
    }
}
