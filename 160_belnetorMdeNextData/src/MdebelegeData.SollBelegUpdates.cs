using System.Data;
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    public static partial class MdeBelegeData
    {
        private partial class MdeBelegFlat
        {
            /// <summary>
            /// Loads the target document the captured one refers to and prepares its changes: the
            /// lock mark (whole document or the assigned positions) and, by mode, its release
            /// (Save) or its processed flag (SaveAndDone). Nothing is written here.
            /// </summary>
            public void InitSollBelegUpdates(IDbConnection conn, IDbTransaction trans, SollBelegUpdateMode mode, SollBelegSperrMode sperrMode)
            {
                if (mode == SollBelegUpdateMode.None || Beleg.ReferenzMdeBelId.GetValueOrDefault() == 0)
                {
                    return;
                }

                var key = new
                {
                    Beleg.Mandant,
                    SessionID = Beleg.ReferenzSessionId.GetValueOrDefault(),
                    MachineID = Beleg.ReferenzMachineId,
                    MdeBelID = Beleg.ReferenzMdeBelId.GetValueOrDefault()
                };
                const string clause = "Mandant = @Mandant and SessionID = @SessionID and MachineID = @MachineID and MdeBelID = @MdeBelID";

                // A target document deleted meanwhile leaves nothing to update.
                SollBeleg = conn.SelectFirstOrDefault<MdeBeleg>(trans, clause, key);
                if (SollBeleg == null)
                {
                    return;
                }

                if (sperrMode == SollBelegSperrMode.Beleg)
                {
                    SollBeleg.IstBearbeitet = -1;
                }
                else if (sperrMode == SollBelegSperrMode.Position)
                {
                    foreach (var sollPos in conn.Select<MdeBelegPosition>(trans, clause, key))
                    {
                        if (IstSollPositionZugeordnet(sollPos))
                        {
                            sollPos.BearbeitetVon = Beleg.MdeErfasser;
                            SollBelegPositionen.Add(sollPos);
                        }
                    }
                }

                if (mode == SollBelegUpdateMode.Save)
                {
                    // With a continue mode set on the document type the target document is not printed.
                    var belegart = MdeBelegartenData.Get(conn, trans, Beleg.Mandant, Beleg.MdeBelegkennzeichen);
                    Beleg.ZielbelegDrucken = belegart?.ZielbelegFortsetzenModus.GetValueOrDefault() != 0 ? (short)0 : (short)1;
                    SollBeleg.SperrStatus = 0;
                    SollBeleg.InBearbeitung = null;
                }
                else if (mode == SollBelegUpdateMode.SaveAndDone)
                {
                    Beleg.ZielbelegDrucken = 1;
                    SollBeleg.IstVerarbeitet = -1;
                }
            }
        }
    }
}
