/*
 * Copies the pictures and the signature collected on an MDE document into the target tables
 * through the client's MainDevice.
 */
using System;
using System.Linq;
using belnetor.Mde;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Mde.Helpers
{
  internal static class BuildData
  {
    /// <summary>
    /// Each picture is converted and inserted on the device's current connection and transaction;
    /// an empty list does nothing.
    /// </summary>
    public static void InsertBilder(Mandant man, MdeBeleg mdeBeleg)
    {
      if (!mdeBeleg.Bilder.Any())
        return;

      foreach (var bild in mdeBeleg.Bilder)
        MdePictureSage100Data.Insert(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), bild.ToSage100Picture());
    }

    [Obsolete("This property is obsolete. Not used in MDE.Next.", false)]
    internal static void InsertUnterschrift(Mandant man, MdeBeleg mdeBeleg, MdeBildVerursacherTyp verursacherTyp)
    {
      // Nothing is written without a signature, or while the MDE document has no ELBELOR target
      // id.
      if (mdeBeleg.Unterschrift == null || mdeBeleg.BelIdELBELOR.GetValueOrDefault() == 0)
        return;

      var table = "";
      // Only EK and VK originators have a signature table; any other type returns without writing.
      if (verursacherTyp == MdeBildVerursacherTyp.Einkaufsbeleg) table = "abaMdeEKBelege";
      if (verursacherTyp == MdeBildVerursacherTyp.Verkaufsbeleg) table = "abaMdeVKBelege";
      if (string.IsNullOrWhiteSpace(table))
        return;

      // Inserts at most one signature per target document. An existing row for the BelID is kept;
      // otherwise signature and format are copied from the matching abaMdeBelege row, and nothing
      // is written when that row is missing.
      var query = $"if not exists(select 1 from {table} where Mandant = @mandant and BelId = @BelIdELBELOR) " +
                      $"begin     " +
                      $"insert into {table} (Mandant, BelID, Unterschrift, UnterschriftFormat)     " +
                      $"select @Mandant, @BelIdELBELOR, Unterschrift, UnterschriftFormat from abaMdeBelege with (readuncommitted)      " +
                      $"where Mandant = @Mandant and MdeBelId = @MdeBelID and SessionId = @SessionId and MachineID = @MachineID " +
                      $"end";
      GenericDeviceDapper.Execute(
        man.MainDevice,
        query,
        new
        {
          Mandant = man.Id,
          BelIdELBELOR = mdeBeleg.BelIdELBELOR.GetValueOrDefault(),
          MdeBelId = mdeBeleg.MdeBelID,
          SessionId = mdeBeleg.SessionID,
          MachineId = mdeBeleg.MachineID
        });
    }
  }
}
