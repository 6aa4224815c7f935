/*
 * Collects pictures and opens them in a single BilderFormManager dialog. The source is chosen from
 * MacroTempVars: a non-blank _pMachineId selects the pictures and signature of one MDE record.
 * Otherwise a non-zero _pVerursacherId selects pictures stored for an originator of a given type.
 * With neither value, the routine returns without showing anything. Each picture is added with an
 * ID and a caption before the dialog opens, and failures are logged and returned as the message.
 */
namespace belnetor.Sage100.Wawi.Mde.RealTimeData
{
    using Renlarex.Core.Tools;
    using Renlarex.OfficeLine.Engine;
    using Renlarex.OfficeLine.Shared;
    using System;
    using System.Linq;
    using belnetor.Mde;
    using belnetor.Sage100.Integration;
    using belnetor.Sage100.Integration.Data;
    using belnetor.Sage100.Integration.Picture;

    public class AppLibShowPicture : AppLibraryExecuteBase
    {
        protected override string Execute()
        {
            try
            {
                switch (this.FunctionName)
                {
                    case "ShowPicture":
                        this.ShowPicture(out var res);
                        return res;
                    default:
                        throw new NotSupportedException("Der Funktion '" + this.FunctionName + "' in 'AppLibPrintMdeBelegSingle' ist nicht unterstützt. (AppLibraryCall)");
                }
            }
            catch (Exception ex)
            {
                Tools.LogError(ex, new ApplicationStateInfo());
                return ex.Message;
            }
        }

        private void ShowPicture(out string errMsg)
        {
            errMsg = string.Empty;
            try
            {
                var picMgr = new BilderFormManager();

                // This branch takes precedence, so when a machine ID is present any originator
                // values are ignored. It also reads _pSessionId and _pMdeBelId, parsing the latter
                // as long.
                if (MacroTempVars.Any(p => p.Key == "_pMachineId") && !string.IsNullOrWhiteSpace(ConversionHelper.ToString(MacroTempVars["_pMachineId"])))
                {
                    var mdeBel = MdeBelegeData.Get(
                        Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, ConversionHelper.ToInt32(MacroTempVars["_pSessionId"]),
                        ConversionHelper.ToString(MacroTempVars["_pMachineId"]), long.Parse(ConversionHelper.ToString(MacroTempVars["_pMdeBelId"])), belnetor.Mde.TableMode.InUse);

                    // Each stored picture keeps its own ID and is captioned with the record ID and
                    // its internal position ID.
                    mdeBel.Bilder.ForEach(p => picMgr.AddPictureToCollection(p.Id, string.Format("MDE-Beleg: {0}, int. Pos.-Nr.: {1}", p.MdeBelID, p.MdeBelPosID), p.Bild));
                    // The signature, when present, is added last under ID 0.
                    if (mdeBel.Unterschrift != null) picMgr.AddPictureToCollection(0, string.Format("MDE-Beleg: {0}", mdeBel.MdeBelID), mdeBel.Unterschrift);

                }
                else if (MacroTempVars.Any(p => p.Key == "_pVerursacherId") && ConversionHelper.ToInt32(MacroTempVars["_pVerursacherId"]) != 0)
                {
                    var verursacherId = ConversionHelper.ToInt32(MacroTempVars["_pVerursacherId"]);
                    var verursacherSubId = ConversionHelper.ToInt32(MacroTempVars["_pVerursacherSubId"]);
                    var verursachertyp = (MdeBildVerursacherTyp)ConversionHelper.ToInt16(MacroTempVars["_pVerursacherTyp"]);

                    var data = MdePictureSage100Data.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, verursacherId, verursachertyp);
                    // A sub ID of 0 means no filter, so every picture of the originator is kept;
                    // any other value keeps only pictures with that sub ID.
                    if (verursacherSubId != 0) data = data.Where(p => p.VerursacherSubId == verursacherSubId);

                    // Entries without image data are skipped.
                    foreach (var pic in data.Where(p => p.Bild != null))
                    {
                        var infoText = string.Format("Beleg: {0}", verursacherId);
                        // The caption gets a type-specific suffix only for a non-zero sub ID;
                        // types not listed in the switch keep just the base text.
                        if (pic.VerursacherSubId != 0)
                        {
                            switch (pic.Verursachertyp)
                            {
                                case MdeBildVerursacherTyp.MdeBelegPosition:
                                    infoText += string.Format("int. BelPosId: {0}", pic.VerursacherSubId);
                                    break;
                                case MdeBildVerursacherTyp.MdeBelegPositionCharge:
                                    infoText += string.Format("int. BelPosId: {0}", pic.VerursacherSubId);
                                    break;
                                case MdeBildVerursacherTyp.LGBewID:
                                    infoText += string.Format("Lagerbuchung: {0}", pic.VerursacherSubId);
                                    break;
                                case MdeBildVerursacherTyp.RueckmeldungID:
                                    infoText += string.Format("Rückmeldung: {0}", pic.VerursacherSubId);
                                    break;
                            }
                        }
                        picMgr.AddPictureToCollection(pic.Id, infoText, pic.Bild);
                    }
                }
                else
                {
                    // Neither source was given, so the dialog is not opened and the error message
                    // stays empty.
                    return;
                }

                picMgr.ShowDialogPicture();
            }
            catch (Exception ex)
            {
                Tools.LogError(ex, new ApplicationStateInfo());
                errMsg = ex.Message;
            }
        }
    }
}
