/*
 * Integration tests of saving, locking and reading documents against a database built by Database
 * from the real scripts. SeedTarget lays down a locked target document with two positions. It
 * returns an unsaved device document that refers to that target and carries one position tied to
 * target position 1. The save tests pass it to MdeBelegeData.Save and then read the results back
 * through a second connection.
 */
using belnetor.Data;
using belnetor.MdeNext.Data;
using Dapper;

namespace MdeNextData.Tests;

public class MdeBelegeTests
{
    /// <summary>
    /// The target (document 100 of machine SERVER, session 0) is marked as a target document
    /// (IstSollBeleg -1), is unprocessed and is locked (SperrStatus 1) by the user who also edits
    /// the device document.
    /// </summary>
    private static MdeBeleg SeedTarget(System.Data.IDbConnection conn)
    {
        conn.Execute(@"insert into abaMdeBelege (Mandant, SessionID, MachineID, MdeBelID, MdeBelegkennzeichen, IstSollBeleg, IstVerarbeitet, SperrStatus, InBearbeitung)
                       values (1, 0, 'SERVER', 100, 'WE', -1, 0, 1, 'anna')");
        conn.Execute(@"insert into abaMdeBelegePositionen (Mandant, SessionID, MachineID, MdeBelID, MdeBelPosID, Artikelnummer, MengeBasis)
                       values (1, 0, 'SERVER', 100, 1, 'A-1', 5)");
        conn.Execute(@"insert into abaMdeBelegePositionen (Mandant, SessionID, MachineID, MdeBelID, MdeBelPosID, Artikelnummer, MengeBasis)
                       values (1, 0, 'SERVER', 100, 2, 'A-2', 3)");
        var beleg = new MdeBeleg
        {
            Mandant = 1, SessionID = 7, MachineID = "MDE1", MdeBelegkennzeichen = "WE", Bearbeiter = "anna", MdeErfasser = "anna",
            ReferenzMachineId = "SERVER", ReferenzSessionId = 0, ReferenzMdeBelId = 100,
        };
        // Only target position 1 is linked through SollbelegBelPosId; position 2 is left
        // unassigned for the position-lock test.
        beleg.Positionen.Add(new MdeBelegPosition { MdeBelPosID = 1, Artikelnummer = "A-1", MengeBasis = 5, SollbelegBelPosId = 1 });
        return beleg;
    }

    [Fact]
    public void Save_SaveAndDone_ClosesTheTargetDocumentAndReleasesIt()
    {
        using var db = new Database();
        using var conn = db.Open();
        var beleg = SeedTarget(conn);

        // SaveAndDone with a document-level lock should finish the target and save the device
        // document in one call.
        MdeBelegeData.Save(conn, null, beleg, SollBelegUpdateMode.SaveAndDone, SollBelegSperrMode.Beleg);

        using var check = db.Open();
        // Reads the target back through a fresh connection to see what Save committed.
        var target = check.QuerySingle("select IstVerarbeitet, IstBearbeitet, SperrStatus, InBearbeitung from abaMdeBelege where MdeBelID = 100");
        Assert.Equal(-1, (int)target.IstVerarbeitet);
        Assert.Equal(-1, (int)target.IstBearbeitet);
        // The lock must be released: status 0 and no holder name.
        Assert.Equal(0, (int)target.SperrStatus);
        Assert.Null(target.InBearbeitung);
        // The saved device document is marked for printing its target document and keeps its
        // single position.
        Assert.Equal(1, check.ExecuteScalar<int>("select ZielbelegDrucken from abaMdeBelege where MachineID = 'MDE1'"));
        Assert.Equal(1, check.ExecuteScalar<int>("select count(*) from abaMdeBelegePositionen where MachineID = 'MDE1'"));
    }

    [Fact]
    public void Save_PositionLock_StampsOnlyTheAssignedTargetPositions_AndKeepsTheTargetOpen()
    {
        using var db = new Database();
        using var conn = db.Open();
        var beleg = SeedTarget(conn);

        // Plain Save with position locking stamps positions but must not finish the target.
        MdeBelegeData.Save(conn, null, beleg, SollBelegUpdateMode.Save, SollBelegSperrMode.Position);

        using var check = db.Open();
        Assert.Equal(0, check.ExecuteScalar<int>("select IstVerarbeitet from abaMdeBelege where MdeBelID = 100"));
        // Only the linked position 1 is stamped with the editor; position 2 stays null.
        Assert.Equal(new[] { "anna", null }, check.Query<string>("select BearbeitetVon from abaMdeBelegePositionen where MdeBelID = 100 order by MdeBelPosID"));
    }

    [Fact]
    public void SollBeleg_Get_LoadsTheTargetHeader()
    {
        using var db = new Database();
        using var conn = db.Open();
        SeedTarget(conn);

        Assert.Equal("WE", SollBelegData.Get(conn, null, 1, 0, "SERVER", 100).MdeBelegkennzeichen);
    }

    [Fact]
    public void DocumentType_ReadsTheBatchVariantSettingApartFromTheMaterialFeedbackCheck()
    {
        using var db = new Database();
        using var conn = db.Open();
        conn.Execute("insert into abaMdeBelegarten (Kennzeichen, Aktiv) values ('PR', -1)");
        // The two settings are stored as separate rows for document type PR, one "0" and one "-1".
        // Each property must read back its own value.
        conn.Execute("insert into abaEigenschaften (Mandant, Typ, Eigenschaft, Bereich, Wert) values (1, 0, 61, 'PR', '0'), (1, 0, 63, 'PR', '-1')");

        var art = MdeBelegartenData.Get(conn, null, 1, "PR");

        Assert.False(art.GetProperty<bool>(Eigenschaften.MaterialrueckmeldungPruefen));
        Assert.True(art.GetProperty<bool>(Eigenschaften.MitELBELORChargenAuspraegungID));
    }

    [Fact]
    public void SollBeleg_Lock_IsRefusedToAUserWhoseNameIsOnlyPartOfTheHolders()
    {
        using var db = new Database();
        using var conn = db.Open();
        SeedTarget(conn);

        // "ann" is only a prefix of the holder's name, so the lock must be refused and the holder
        // left unchanged.
        Assert.Throws<System.Data.ReadOnlyException>(() => SollBelegData.LockBeleg(conn, null, 1, 0, "SERVER", 100, "ann"));
        Assert.Equal("anna", conn.ExecuteScalar<string>("select InBearbeitung from abaMdeBelege where MdeBelID = 100"));
    }

    [Fact]
    public void UserDefinedFields_AreWrittenAndReadWithTheEntity()
    {
        using var db = new Database();
        using var conn = db.Open();
        // Adds the column and registers it as a user-defined field of the document class, in two
        // batches split at GO.
        Database.Run(conn, @"alter table abaMdeBelege add USER_Lieferschein varchar(50) null
GO
insert into USysClassFields (Class, Field, Type, Nullable) values ('MDE-Beleg', 'USER_Lieferschein', 10, -1)");
        // The field definitions are cached, so the cache is reset for the provider to see the new
        // field.
        UserDefinedFieldsProvider.ResetCache();
        var beleg = new MdeBeleg { Mandant = 1, SessionID = 1, MachineID = "MDE1", MdeBelID = 5, MdeBelegkennzeichen = "WE" };
        beleg.UserDefinedFields = UserDefinedFieldsProvider.Get(conn, null, beleg.UserDefinedFieldsClassName);
        // Field names are looked up without regard to case: the lower-case key must reach
        // USER_Lieferschein.
        beleg.UserDefinedFields["user_lieferschein"].Value = "LS-4711";

        conn.Insert(null, beleg);

        // The id is passed as a long to match the entity key type.
        var read = conn.SelectFirstOrDefault<MdeBeleg>(null, "MachineID = @MachineID and MdeBelID = @MdeBelID", new { MachineID = "MDE1", MdeBelID = 5L });
        Assert.Equal("LS-4711", read.UserDefinedFields["USER_Lieferschein"].GetString());
    }

    [Fact]
    public void UpsertPositions_WritesTheReferenceCollies()
    {
        using var db = new Database();
        var pos = new MdeBelegPosition { Mandant = 1, SessionID = 1, MachineID = "MDE1", MdeBelID = 5, MdeBelPosID = 1, Artikelnummer = "A-1" };
        var colli = new MdeBelegPositionReferenzColli { Menge = 2 };
        pos.Referenzen.Add(new MdeBelegPositionReferenz { Collies = { colli } });

        MdeBelegeData.UpsertPositions(db.Open(), null, new[] { pos });
        colli.Menge = 3;
        // The second call must update the existing colli row, not add one; QuerySingle would throw
        // on two rows.
        MdeBelegeData.UpsertPositions(db.Open(), null, new[] { pos });

        using var check = db.Open();
        Assert.Equal(3m, check.QuerySingle<decimal>("select Menge from abaMdeBelegePositionenReferenzCollis where MdeBelID = 5"));
    }

    [Fact]
    public void UpdateKeys_GivesANewParcelANumberNotUsedOnItsPallet()
    {
        var pal = new MdeBelegPositionReferenzPal();
        pal.Collies.Add(new MdeBelegPositionReferenzPalColli());
        // One colli without an id (0) and one already numbered 1 on the same pallet.
        pal.Collies.Add(new MdeBelegPositionReferenzPalColli { MdeBelPosPalColliID = 1 });
        var referenz = new MdeBelegPositionReferenz { Paletten = { pal } };

        referenz.UpdateKeys();

        // The new colli gets the next free number, 1 + 1 = 2, and the existing one keeps 1.
        Assert.Equal(new[] { 2, 1 }, pal.Collies.Select(c => c.MdeBelPosPalColliID));
    }
}
