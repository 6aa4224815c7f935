/*
 * Runs macros directly, without the host. Each test opens its own database in a per-instance temp
 * directory, seeded from three SQL files. Parameters turns name=value strings into
 * NamedParameters, and Run executes a MacroProcessBase subclass on them. Tests then check the
 * returned parameters, the cancel message or rows read back with Dapper. The capture screen's
 * BelegHandler and the tree view are driven on the same databases, and xUnit's new instance per
 * test gives every test a fresh directory through the constructor and Dispose.
 */
using System;
using System.IO;
using System.Linq;
using belnetor.Sage100.Wawi.Mde.RealTimeData.BusinessProcesses;
using belnetor.Sage100.Wawi.Mde.RealTimeData.Makros;
using Dapper;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using RenlarexHost;
using Xunit;

namespace MdeFreigabe.Tests
{
    /// <summary>077's RealTimeData macros, the capture screen's data and the tree view (MDE-14…19, 22, 23), started as the host starts them, on the
    /// seeds mdefreigabe-seed.sql, mde-rtd-seed.sql and the stock seed of Lager.Tests.</summary>
    public class MdeRealTimeDataTests : IDisposable
    {
        /// <summary>
        /// The GUID in the directory name keeps test instances apart.
        /// </summary>
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "mde-rtd-" + Guid.NewGuid().ToString("N"));

        /// <summary>
        /// Open writes erp.db into this directory, so the directory must exist before any test
        /// opens the database.
        /// </summary>
        public MdeRealTimeDataTests() => Directory.CreateDirectory(_dir);

        /// <summary>
        /// The recursive flag deletes the database file and anything else inside together with the
        /// directory.
        /// </summary>
        public void Dispose() => Directory.Delete(_dir, true);

        /// <summary>
        /// The seed files are passed with the stock seed first. Every test calls Open once, so each
        /// one works on a database made only for it.
        /// </summary>
        private Mandant Open() => HostSession.Open(Path.Combine(_dir, "erp.db"), 1,
            new[] { "lager-seed.sql", "mdefreigabe-seed.sql", "mde-rtd-seed.sql" }.Select(f => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", f)));

        /// <summary>name=value pairs as the host passes them; a value [a|b] is a list parameter (the selected rows).</summary>
        private static NamedParameters Parameters(params string[] pairs)
        {
            var prms = new NamedParameters();
            foreach (var pair in pairs)
            {
                // Every pair must contain '='. The name is everything before the first one, so the
                // value keeps any later '=' characters.
                var i = pair.IndexOf('=');
                // Trim removes all leading and trailing brackets, so [6002:0:VA:4000:0] becomes
                // 6002:0:VA:4000:0. An empty value such as _BelIdSelected= stays empty.
                var p = new NamedParameter(pair.Substring(0, i), pair.Substring(i + 1).Trim('[', ']'));
                // A list is built only when the raw value starts with '['. The bounds check keeps
                // a pair that ends in '=' from reading past the string.
                if (i + 1 < pair.Length && pair[i + 1] == '[')
                {
                    var items = new NamedParameters();
                    // Each item takes the outer name. For example, Kennzeichen=[WE|LS] yields the
                    // value WE|LS plus two items both named Kennzeichen, while [0] still yields a
                    // list of one.
                    items.AddRange(p.Value.Split('|').Select(v => new NamedParameter(p.Name, v)));
                    p.ValueList = items;
                }
                prms.Add(p);
            }
            return prms;
        }

        private static NamedParameters Run<T>(Mandant man, out string cancelMessage, params string[] pairs) where T : MacroProcessBase, new()
        {
            // A new macro instance runs on each call, and its result parameters are returned to
            // the test.
            var result = new T().Run(man, Parameters(pairs), out var cancel, out cancelMessage);
            // The message counts only when the macro cancelled. Text left in cancelMessage without
            // a cancel reads as null, so Assert.Null(msg) marks success.
            if (!cancel) cancelMessage = null;
            return result;
        }

        /// <summary>
        /// If TryGetItem yields null, the result is null instead of an exception, so a missing
        /// output fails the equality check.
        /// </summary>
        private static string Value(NamedParameters result, string name) => result.TryGetItem(name)?.Value;

        [Fact]
        public void Release_dialog_prepares_the_target_type_and_sees_the_existing_release_the_release_stops_at_the_licence()
        {
            using (var man = Open())
            {
                // The row key reaches the macro only through the selected-row list. The empty
                // _BelIdSelected comes back filled with 6002, the first part of that key.
                var prepared = Run<MdeBelegfreigabePrepare>(man, out var msg, "_BelIdSelected=", "_BelPosIdSelected=", "$Me($IndexSelected).RecordKey=[6002:0:VA:4000:0]");
                Assert.Null(msg);
                Assert.Equal("KOS", Value(prepared, "_MdeBelegkennzeichen"));
                // Here -1 flags an existing release; the next test expects 0 when there is none.
                Assert.Equal("-1", Value(prepared, "_MdeFreigabeVorhanden"));
                Assert.Equal("6002", Value(prepared, "_BelIdSelected"));

                // The execute step runs on document 6001 with target type KOS and mode 4000. Only
                // its cancel text is checked.
                Run<MdeBelegfreigabeExecute>(man, out msg, "pBelIdSelected=6001", "pBelPosIdSelected=", "pMdeBelegartSollbeleg=KOS", "pMdeUser=sa", "pMdeBelegartModus=4000");
                Assert.StartsWith("Für mobile Datenerfassung (46) ist keine Lizenz vorhanden.", msg);
            }
        }

        [Fact]
        public void Release_without_a_target_document_type_is_proposed_with_none_and_flags_no_release()
        {
            using (var man = Open())
            {
                // With KOS inactive, there is no target type to propose, so the prepare returns an
                // empty type and a release flag of 0.
                man.MainDevice.ConnectionAdoNet.RealConnection.Execute("UPDATE abaMdeBelegarten SET Aktiv = 0 WHERE Kennzeichen = 'KOS'");
                var prepared = Run<MdeBelegfreigabePrepare>(man, out var msg, "_BelIdSelected=", "_BelPosIdSelected=", "$Me($IndexSelected).RecordKey=[6001:0:VA:4000:0]");
                Assert.Equal("", Value(prepared, "_MdeBelegkennzeichen"));
                Assert.Equal("0", Value(prepared, "_MdeFreigabeVorhanden"));

                // Validate on the same row then cancels. Only the presence of a message is
                // checked, not its wording.
                Run<MdeBelegfreigabeValidate>(man, out msg, "$Me($IndexSelected).RecordKey=[6001:0:VA:4000:0]");
                Assert.NotNull(msg);
            }
        }

        [Fact]
        public void Picking_store_positions_are_added_changed_and_deleted()
        {
            using (var man = Open())
            {
                var conn = man.MainDevice.ConnectionAdoNet.RealConnection;
                // Connection 2 with store 1 is expected to land on target place 12. The row is
                // found again by its memo, and the amount is stored as MengeBasis.
                Run<MdeKommLagerAddPos>(man, out var msg, "pConnID=2", "pKommLagerId=1", "pArtikelnummer=A-100", "pAuspraegungID=0", "pMenge=12", "pMemo=Nachschub");
                Assert.Null(msg);
                Assert.Equal(12m, conn.ExecuteScalar<decimal>("SELECT MengeBasis FROM abaTmpMdeKommissionierlagerFuellen WHERE ConnID = 2 AND ZiellagerplatzID = 12 AND Memo = 'Nachschub'"));

                // The record key addresses the seeded row of connection 1. Changing the amount to
                // 8 updates both MengeBasis and MengeLager, as the asserts below show.
                Run<MdeKommLagerChangePos>(man, out msg, "pRecordKey=1:1:A-100:0:0:HL:HL", "pMenge=8", "pMemo=mehr");
                Assert.Null(msg);
                var changed = conn.QuerySingle("SELECT MengeBasis, MengeLager, Memo FROM abaTmpMdeKommissionierlagerFuellen WHERE ConnID = 1");
                Assert.Equal(8m, Convert.ToDecimal(changed.MengeBasis));
                Assert.Equal(8m, Convert.ToDecimal(changed.MengeLager));
                Assert.Equal("mehr", (string)changed.Memo);

                // Deleting takes the key from the selected-row list, not from a plain parameter.
                // Afterwards no row of connection 1 remains.
                Run<MdeKommLagerDeletePos>(man, out msg, "$Me($IndexSelected).RecordKey=[1:1:A-100:0:0:HL:HL]");
                Assert.Null(msg);
                Assert.Equal(0, conn.ExecuteScalar<int>("SELECT COUNT(*) FROM abaTmpMdeKommissionierlagerFuellen WHERE ConnID = 1"));
            }
        }

        [Fact]
        public void Picking_store_position_of_a_key_that_stands_already_is_refused()
        {
            using (var man = Open())
            {
                // The seed already holds connection 1 with store 1 and A-100, so adding the same
                // key is refused.
                Run<MdeKommLagerAddPos>(man, out var msg, "pConnID=1", "pKommLagerId=1", "pArtikelnummer=A-100", "pAuspraegungID=0", "pMenge=3", "pMemo=");
                Assert.Contains("bereits vorhanden", msg);
                // A store id the seed does not know is refused, and the message names that id.
                Run<MdeKommLagerAddPos>(man, out msg, "pConnID=3", "pKommLagerId=99", "pArtikelnummer=A-100", "pAuspraegungID=0", "pMenge=3", "pMemo=");
                Assert.Contains("(ID 99) nicht gefunden", msg);
            }
        }

        // MDE-15: the release of the prepared positions (no new preparation) writes the refill as a KLF target document: A-100 from 11 to 12.
        [Fact]
        public void Picking_store_release_writes_the_prepared_position_as_a_transfer_target_document()
        {
            using (var man = Open())
            {
                Run<MdeKommLagerValidate>(man, out var msg, "_Id=1");
                Assert.Null(msg);
                // _ExecuteData=True performs the release on the rows connection 1 already holds.
                Run<MdeKommLagerExecute>(man, out msg, "_Id=1", "_ConnId=1", "_PrepareData=False", "_ExecuteData=True");
                Assert.Null(msg);
                // The join finds the target document of type KLF with IstSollBeleg = -1, its
                // position, and its KommLagerId property. The store id therefore comes back as the
                // text 1.
                var pos = man.MainDevice.ConnectionAdoNet.RealConnection.QuerySingle(
                    "SELECT p.Artikelnummer, p.MengeBasis, p.HerkunftsLPKennung, p.LagerPlatzID, e.Wert FROM abaMdeBelege b JOIN abaMdeBelegePositionen p ON p.MdeBelID = b.MdeBelID " +
                    "JOIN abaMdeBelegeEigenschaften e ON e.MdeBelID = b.MdeBelID AND e.Eigenschaft = 'KommLagerId' WHERE b.MdeBelegkennzeichen = 'KLF' AND b.IstSollBeleg = -1");
                Assert.Equal("A-100", (string)pos.Artikelnummer);
                Assert.Equal(5m, Convert.ToDecimal(pos.MengeBasis));
                Assert.Equal(11L, Convert.ToInt64(pos.HerkunftsLPKennung));
                Assert.Equal(12L, Convert.ToInt64(pos.LagerPlatzID));
                Assert.Equal("1", (string)pos.Wert);
            }
        }

        [Fact]
        public void Document_maintenance_clears_the_error_sets_year_and_scan_mode_and_archives_on_delete()
        {
            using (var man = Open())
            {
                var conn = man.MainDevice.ConnectionAdoNet.RealConnection;
                // The shared FROM/WHERE tail keeps every read below on the same machine and
                // document.
                const string where = " FROM abaMdeBelege WHERE MachineID = 'MDE02' AND MdeBelID = 2612170001";
                Run<MdeBelegClearFehler>(man, out var msg, "$Me($IndexSelected).RecordKey=[5:MDE02:2612170001]");
                Assert.Null(msg);
                // After clearing, the status reads 0 and MdeFehler is null, while StatusBearbeiter
                // still holds M-07.
                var doc = conn.QuerySingle("SELECT Status, MdeFehler, StatusBearbeiter" + where);
                Assert.Equal(0L, (long)doc.Status);
                Assert.Null(doc.MdeFehler);
                Assert.Equal("M-07", (string)doc.StatusBearbeiter);

                // Year and scan mode are changed first and read back together afterwards; their
                // cancel messages are not checked.
                Run<MdeBelegChangeBelegjahr>(man, out msg, "pRecordKey=[5:MDE02:2612170001]", "pBelegjahr=2027");
                Run<MdeBelegScanSetModus>(man, out msg, "$Me($IndexSelected).RecordKey=[5:MDE02:2612170001]", "_ScanModus=2");
                Assert.Equal(2027L, conn.ExecuteScalar<long>("SELECT Belegjahr" + where));
                Assert.Equal(2L, conn.ExecuteScalar<long>("SELECT ScanModus" + where));

                // The feedback row is addressed by its id together with the reference document,
                // position and machine.
                Run<MdeRueckmeldungClearFehler>(man, out msg, "_MdeRueckmeldungId=2612170002", "_ReferenzBelId=7001", "_ReferenzBelPosId=1", "_MachineId=MDE02");
                Assert.Equal(0L, conn.ExecuteScalar<long>("SELECT Status FROM abaMdeRueckMeldungen WHERE MdeRueckMeldungID = 2612170002"));

                // Delete takes machine, session and document as separate parameters. The row then
                // leaves abaMdeBelege, and one copy appears in abaMdeArchivBelege.
                Run<MdeBelegDelete>(man, out msg, "_MachineId=MDE02", "_SessionId=5", "_MdeBelId=2612170001");
                Assert.Null(msg);
                Assert.Equal(0, conn.ExecuteScalar<int>("SELECT COUNT(*)" + where));
                Assert.Equal(1, conn.ExecuteScalar<int>("SELECT COUNT(*) FROM abaMdeArchivBelege WHERE MachineID = 'MDE02' AND MdeBelID = 2612170001"));
            }
        }

        [Fact]
        public void Setting_processed_by_hand_notes_it_in_the_warnings()
        {
            using (var man = Open())
            {
                // Both flags are passed as -1, and the check accepts any non-zero IstVerarbeitet.
                Run<MdeBelegStatusBearbeitet>(man, out var msg, "$Me($IndexSelected).RecordKey=[5:MDE02:2612170001]", "_IstBearbeitet=-1", "_IstVerarbeitet=-1");
                var doc = man.MainDevice.ConnectionAdoNet.RealConnection.QuerySingle("SELECT IstVerarbeitet, MdeWarnungen FROM abaMdeBelege WHERE MdeBelID = 2612170001");
                Assert.NotEqual(0L, (long)doc.IstVerarbeitet);
                // Setting the flag by hand adds a note at the start of MdeWarnungen.
                Assert.StartsWith("Kennzeichen 'IstVerarbeitet' manuell gesetzt", (string)doc.MdeWarnungen);
            }
        }

        [Fact]
        public void Posting_one_document_now_stops_at_the_licence_and_stores_the_refusal()
        {
            using (var man = Open())
            {
                // The refusal shows up twice: as the cancel message and as MdeFehler on the
                // document, so it stays stored after the macro ends.
                Run<MdeBelegExecute>(man, out var msg, "_MachineId=MDE01", "_SessionId=3", "_MdeBelId=2602010001", "_MdeBelegkennzeichen=LS");
                Assert.StartsWith("Für mobile Datenerfassung (46) ist keine Lizenz vorhanden.", msg);
                Assert.StartsWith("Für mobile Datenerfassung (46)", man.MainDevice.ConnectionAdoNet.RealConnection.ExecuteScalar<string>("SELECT MdeFehler FROM abaMdeBelege WHERE MdeBelID = 2602010001"));
            }
        }

        [Fact]
        public void Template_import_brings_the_type_and_the_default_type_and_the_validator_lists_types_that_stand()
        {
            using (var man = Open())
            {
                var conn = man.MainDevice.ConnectionAdoNet.RealConnection;
                // Of WE and LS, only LS is reported, as Lieferschein (LS), since only LS already
                // stands in the seed.
                Run<MdeBelegartenTemplateImportValidator>(man, out var msg, "Kennzeichen=[WE|LS]");
                Assert.Equal("Lieferschein (LS)", msg);

                Run<MdeBelegartenTemplateImport>(man, out msg, "Kennzeichen=[WE]");
                Assert.Null(msg);
                // Importing WE brings the * type along, and EL is set as WE's default type.
                Assert.Equal(new[] { "*", "WE" }, conn.Query<string>("SELECT Kennzeichen FROM abaMdeBelegarten WHERE Kennzeichen IN ('WE', '*') ORDER BY Kennzeichen"));
                Assert.Equal("EL", conn.ExecuteScalar<string>("SELECT StandardBelegartKennzeichen FROM abaMdeBelegarten WHERE Kennzeichen = 'WE'"));

                // An unknown template key makes the import cancel.
                Run<MdeBelegartenTemplateImport>(man, out msg, "Kennzeichen=[XX]");
                Assert.NotNull(msg);
            }
        }

        [Fact]
        public void Document_type_settings_are_written_per_selected_type()
        {
            using (var man = Open())
            {
                var conn = man.MainDevice.ConnectionAdoNet.RealConnection;
                Run<MdeBelegartenDruckZielVeModeChange>(man, out var msg, "_pKennzeichen=[LS]", "_pDruckZielPalettenetikettModus=2");
                Assert.Null(msg);
                // The list [LS|KOS] updates both types, so afterwards two rows carry mode 1.
                Run<MdeBelegartenMengenvorschlagModeChange>(man, out msg, "_pKennzeichen=[LS|KOS]", "_pMengenvorschlagModus=1");
                Assert.Equal(2L, conn.ExecuteScalar<long>("SELECT DruckZielPalettenetikettModus FROM abaMdeBelegarten WHERE Kennzeichen = 'LS'"));
                Assert.Equal(2, conn.ExecuteScalar<int>("SELECT COUNT(*) FROM abaMdeBelegarten WHERE MengenVorschlagModus = 1"));

                // _Updated comes back as -1 when the user field's display mode changes from the
                // given old value 0 to 1.
                var result = Run<MdeBelegartenUserFieldsAnzeigeModusAendern>(man, out msg, "Kennzeichen=LS", "Class=Beleg", "Field=USER_Fahrer", "_AnzeigeModusAlt=0", "_pAnzeigeModus=1");
                Assert.Equal("-1", Value(result, "_Updated"));

                // the target document types of the list are reported back; an unknown type is not
                result = Run<MdeBelegartenValidate>(man, out msg, "_MdeBelegarten=KOS;XX", "_MdeBelegartenAdd=LS");
                Assert.Equal("KOS", Value(result, "_MdeBelegarten"));
            }
        }

        [Fact]
        public void Inventory_opening_stamps_the_count_list_and_its_places_the_take_over_lists_open_counts()
        {
            using (var man = Open())
            {
                var conn = man.MainDevice.ConnectionAdoNet.RealConnection;
                // The place range HL;1;1;1 to HL;1;1;2 stamps places 11 and 12 into
                // abaMdeIVLagerplaetze. Method 1 with NVE handling 0 sets USER_OhneNVEBehandlung
                // on the count list.
                Run<MdeInventurEroeffnungMdePropertySet>(man, out var msg, "ZaehllisteID=1", "LagerVon=HL", "LagerBis=HL", "LagerplatzVon=HL;1;1;1", "LagerplatzBis=HL;1;1;2",
                    "belnetorMdeInventurmethode=1", "belnetorMdeInventurBehandlungNVE=0");
                Assert.Null(msg);
                Assert.NotEqual(0L, conn.ExecuteScalar<long>("SELECT USER_OhneNVEBehandlung FROM KHKIVBelege WHERE ZaehllisteID = 1"));
                Assert.Equal(new[] { 11L, 12L }, conn.Query<long>("SELECT PlatzID FROM abaMdeIVLagerplaetze WHERE ZaehllisteID = 1 ORDER BY PlatzID"));

                Run<MdeInventurSetEditFlag>(man, out msg, "_zaehllisteID=1");
                Assert.Equal(-1L, conn.ExecuteScalar<long>("SELECT EditFlag FROM KHKIVBelegePositionen WHERE ZaehllisteID = 1"));

                // The list [0] asks for the open count lists, and list 1 comes back as the text 1.
                var result = Run<MdeInventurUebernahmeInitZaehllisten>(man, out msg, "ZaehllistenID=[0]");
                Assert.Equal("1", Value(result, "_abaZaehllistenIDs"));
                result = Run<MdeInventurUebernahmeInitInvPermanent>(man, out msg, "belnetorMdeInventurZaehllistenIDs=1");
                Assert.Equal("-1", Value(result, "_MdeInvPermanenteInvClose"));

                // With _historie=-1, the take-over writes one history row for count list Z-2026-1.
                Run<MdeInventurUebernahmeExecute>(man, out msg, "belnetorMdeInventurZaehllistenIDs=1", "belnetorMdeInventurPermanenteInvClose=0", "_historie=-1");
                Assert.Equal(1, conn.ExecuteScalar<int>("SELECT COUNT(*) FROM KHKIVBelegeHistorie WHERE Zaehlliste = 'Z-2026-1'"));
            }
        }

        [Fact]
        public void Capture_screen_loads_the_document_into_its_container()
        {
            using (var man = Open())
            using (var handler = new belnetor.Sage100.Wawi.Mde.RealTimeData.DataServices.BelegHandler(man))
            {
                // The key has the same session:machine:document form as the record keys above,
                // with 0 and 2026 passed as the other arguments.
                var container = handler.Load("5:MDE02:2612170001", 0, 2026);
                Assert.Equal("LS", container["MdeBelegkennzeichen"]);
                Assert.Equal("D10001", container["Empfaenger"]);
                Assert.Equal("Artikel A-999 unbekannt", container["MdeFehler"]);
            }
        }

        [Fact]
        public void Tree_view_shows_the_document_its_error_and_its_position()
        {
            using (var man = Open())
            {
                // An empty RowSet goes in and the filled rows come back. The first row is the
                // document heading with its status text.
                var rows = new TreeStrukturansicht().Run(man, Parameters("RecordKey=[5:MDE02:2612170001]", "SaveMode=0"), new RowSet());
                Assert.Equal("Beleg: 2612170001; Status: nicht verarbeitet", rows.First()["Text"]);
                Assert.Contains(rows, r => (string)r["Text"] == "Fehler: Artikel A-999 unbekannt");
                Assert.Contains(rows, r => (string)r["Text"] == "Pos.: 1 (A-100 Schraube M6 (7 Stk))");
            }
        }

        [Fact]
        public void Tree_view_still_shows_the_document_when_it_holds_a_text_position()
        {
            using (var man = Open())
            {
                // Adds a zero-amount position of PosType 3 named Hinweis beside the seeded article
                // position; the tree must still list the article position.
                man.MainDevice.ConnectionAdoNet.RealConnection.Execute("INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, Bezeichnung1, Menge, MengeBasis, MengeVerarbeitet, Status, PosType) VALUES (1, 'MDE02', 5, 2612170001, 2, 2, 'Hinweis', 0, 0, 0, 1, 3)");
                var rows = new TreeStrukturansicht().Run(man, Parameters("RecordKey=[5:MDE02:2612170001]", "SaveMode=0"), new RowSet());
                Assert.Contains(rows, r => (string)r["Text"] == "Pos.: 1 (A-100 Schraube M6 (7 Stk))");
            }
        }
    }
}
