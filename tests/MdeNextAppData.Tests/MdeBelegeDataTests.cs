using belnetor.Mde.Next.Data;
using Dapper;
using Microsoft.Data.Sqlite;
using Xunit;

namespace MdeNextAppData.Tests
{
    public class MdeBelegeDataTests
    {
        [Fact]
        public void Planned_documents_locked_by_the_user_stay_in_the_list()
        {
            using var conn = new SqliteConnection("Data Source=:memory:");
            conn.Open();
            conn.Execute(@"create table abaMdeBelegarten (Kennzeichen text, SollbelegView text);
                create table abaEigenschaften (Mandant int, Eigenschaft int, Bereich text, Wert text);
                create table abaMdeBelege (Mandant int, MachineID text, SessionID int, MdeBelID int, MdeBelegkennzeichen text, MdeBelegart text, Standort text,
                    InBearbeitung text, SperrStatus int, FarbeIdHex text, Matchcode text, Liefertermin text, Referenznummer text, ReferenzBelID int,
                    IstSollBeleg int, IstVerarbeitet int, IstBearbeitet int);
                create table abaMdeBelegePositionen (Mandant int, MachineID text, SessionID int, MdeBelID int, MengeBasis int, MengeVerarbeitet int, InBearbeitung text);
                insert into abaMdeBelegarten values ('WE', null);
                insert into abaMdeBelege (Mandant, MachineID, SessionID, MdeBelID, MdeBelegkennzeichen, InBearbeitung, ReferenzBelID, IstSollBeleg, IstVerarbeitet, IstBearbeitet)
                    values (1, 'S', 0, 7, 'WE', 'anna', 7, -1, 0, 0);
                insert into abaMdeBelegePositionen values (1, 'S', 0, 7, 5, 0, null);");

            var list = MdeBelegeData.GetSollBelegeHeaders(conn, null, 1, "WE", "anna", null);

            Assert.Equal(7, Assert.Single(list).ReferenzBelID);
        }
    }
}
