// Stand-in for the Renlarex host type Renlarex.OfficeLine.Pps.Ressourcenliste.RessourcenKopf: the head of an article's
// bill of resources (production variant) in ELBELORPpsRessourcenKopf, with its lines (Positionen).
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Pps.Ressourcenliste
{
    public class RessourcenKopf
    {
        public string Artikelnummer { get; private set; }
        public string Variante { get; private set; }
        public int AuspraegungsHandle { get; private set; }
        public string Bezeichnung1 { get; private set; }
        public string Bezeichnung2 { get; private set; }
        public string Matchcode { get; private set; }
        public string DimensionsText { get; private set; }
        public string ZeichnungsNummer { get; private set; }
        public string Memo { get; private set; }
        public System.Collections.Generic.List<RessourcenPosition> Positionen { get; } = new System.Collections.Generic.List<RessourcenPosition>();

        /// <summary>Reads the variant of the article; false when there is none.</summary>
        public bool Init(Mandant man, string artikelnummer, string variante, int auspraegungsHandle)
        {
            var cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand("SELECT * FROM ELBELORPpsRessourcenKopf WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND Variante = @Variante AND AuspraegungID = @AuspraegungID");
            cmd.AppendInParameter("Mandant", typeof(short), man.Id);
            cmd.AppendInParameter("Artikelnummer", typeof(string), artikelnummer);
            cmd.AppendInParameter("Variante", typeof(string), variante);
            cmd.AppendInParameter("AuspraegungID", typeof(int), auspraegungsHandle);
            using (var r = cmd.ExecuteReader())
            {
                if (!r.Read()) return false;
                Artikelnummer = r.GetString("Artikelnummer");
                Variante = r.GetString("Variante");
                AuspraegungsHandle = r.GetInt32("AuspraegungID");
                Bezeichnung1 = r.GetString("Bezeichnung1");
                Bezeichnung2 = r.GetString("Bezeichnung2");
                Matchcode = r.GetString("Matchcode");
                DimensionsText = r.GetString("DimText");
                ZeichnungsNummer = r.GetString("Zeichnungsnummer");
                Memo = r.GetString("Memo");
            }
            Positionen.Clear();
            var pc = man.MainDevice.GenericConnection.CreateSqlStringCommand("SELECT * FROM ELBELORPpsRessourcenPositionen WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND Variante = @Variante AND AuspraegungIDKopf = @AuspraegungID ORDER BY Position");
            pc.AppendInParameter("Mandant", typeof(short), man.Id);
            pc.AppendInParameter("Artikelnummer", typeof(string), artikelnummer);
            pc.AppendInParameter("Variante", typeof(string), variante);
            pc.AppendInParameter("AuspraegungID", typeof(int), auspraegungsHandle);
            using (var r = pc.ExecuteReader())
                while (r.Read()) Positionen.Add(RessourcenPosition.Read(r));
            return true;
        }
    }
}
