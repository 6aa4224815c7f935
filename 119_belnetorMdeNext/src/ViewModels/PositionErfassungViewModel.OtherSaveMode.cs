using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Views;
using MvvmHelpers;
using Xamarin.Forms;
using Xamarin.Forms.Extended;

namespace belnetor.Mde.Next.ViewModels
{
    public partial class PositionErfassungViewModel : MdeBaseViewModel
    {
        #region Private methods

#if OTHER_VERSION // other version: needs members that exist nowhere; nothing calls SubmitScanPositionAsync
        private async Task SubmitScanPositionAsync()
        {
            if (MdeBuilder.MdeBelegart.OnlineKommissionierungModus == 1 || MdeBuilder.MdeBelegart.OnlineKommissionierungModus == 3)
            {
                // Online picking is triggered only once per line. It is skipped while a picking
                // process is running or when the line is already part of the document.
                if (!_inKommProcess && !MdeBuilder.MdeBeleg.Positionen.Contains(MdeBelegPosition))
                {
                    await HandleOnlineKommissionierungMode(MdePositionsType.OutputScannen);
                }
            }

            LagerplaetzeItem zielLagerplatz = await RequestZielLagerplatz(MdeBelegPosition);

            // Without a target storage place, the line is neither changed nor added.
            if (zielLagerplatz == null)
            {
                return;
            }
            MdeBelegPosition.ZielLagerplatznummer = zielLagerplatz.Lagerplatznummer;
            MdeBelegPosition.ZielLagerplatzBezeichnung = zielLagerplatz.Lagerplatzbezeichnung;

            // Jetzt nochmals nach User-Fields fragen

            bool userFieldsOk = true;

            // User fields are asked for only outside a picking process. Lines inside a process
            // keep the fields of the line that started it.
            if (!_inKommProcess && !MdeBuilder.MdeBeleg.IsPositionInKommProcess(MdeBelegPosition))
            {
                string xtraUserDefinedInformationscaption = string.Join(AppResources.TrennzeichenPunkt,
                    new[]
                    {
                        MdeBelegPosition.Artikelnummer, MdeBelegPosition.Bezeichnung1
                    });
                var userFieldsService = new UserFieldsService(Navigation);
                // The dialog edits a copy, so a cancelled dialog leaves the line's own fields
                // untouched.
                var userDefinedFields = MdeBelegPosition.UserDefinedFields.Clone();
                userFieldsOk = await userFieldsService.RequestUserFields(
                    UserFieldAnzeigeModus.PositionErfassungZielUserErfassung,
                    MdeBuilder,
                    MdeBelegPosition.UserDefinedFieldsClassName,
                    userDefinedFields,
                    MdeBelegPosition,
                    AppResources.CaptionUserFields,
                    xtraUserDefinedInformationscaption);

                if (!userFieldsOk)
                {
                    // On cancel, the whole submit is dropped. Returning here happens after the
                    // target place was already written to the line, but before the line is added.
                    SetFocus.Invoke(null);
                    return;
                }

                // PalInPalWirkung is taken as 0 when null, then narrowed to short before it is
                // cast to the enum.
                var processPositions = MdeBuilder.MdeBeleg.GetProcessPositions(MdeBelegPosition,
                    (PalInPalMode)(short)MdeBuilder.MdeBelegart.PalInPalWirkung.GetValueOrDefault());

                // Each related process line gets its own clone, so later edits on one line do not
                // change the others. The list comes from GetProcessPositions and may include the
                // current line.
                foreach(var pos in processPositions)
                    pos.UserDefinedFields = userDefinedFields.Clone();
            }

            // The description must be refreshed before AddPosition, so the stored line carries the
            // text for this document type.
            await new MdeBelegPositionHelper().RefreshBezeichnungByMdeBelegart(MdeBuilder, MdeBelegPosition);

            await AddPosition(MdeBelegPosition);
            // The auto-save runs after the line is added, so the newly submitted line is part of
            // what gets saved.
            await AutoSaveIfRequired();
            OnPropertyChanged(nameof(Bezeichnung3));
            OnPropertyChanged(nameof(Bezeichnung3Visible));
            OnPropertyChanged(nameof(Bezeichnung4));
            OnPropertyChanged(nameof(Bezeichnung4Visible));
            OnPropertyChanged(nameof(RestMenge));
            OnPropertyChanged(nameof(RestMengeVisible));
            OnPropertyChanged(nameof(RestMengeBadgeColor));
            OnPropertyChanged(nameof(SubmitColor));
            OnPropertyChanged(nameof(ShowFinishedLabelPosition));
            OnPropertyChanged(nameof(ShowFinishedLabelOnlineKomm));
            OnPropertyChanged(nameof(ShowFinishedLabelSaveBeleg));
            OnPropertyChanged(nameof(ShowOnlineKommMaster));
            OnPropertyChanged(nameof(ShowOnlineProdStart));
            OnPropertyChanged(nameof(ShowOnlineProdEnde));
            OnPropertyChanged(nameof(OnlineProdBezeichnung));
            // The VE number is editable again only after the line has been submitted completely.
            // Early returns leave it unchanged.
            VeNummerReadonly = false;
            await AutoShowPositions(false);
        }
#endif
        #endregion

        #region Public methods
        /// <summary>
        /// Picks how the finished document is saved against the planned source document
        /// (SollBeleg). Forced modes return at once without any dialog. All other modes lead to a
        /// dialog, and closing it without a choice yields Cancelled.
        /// </summary>
#if OTHER_VERSION // other version: needs members that exist nowhere; nothing calls SaveBelegModeDependency
        public async Task<SollBelegUpdateMode> SaveBelegModeDependency()
        {
            SollBelegUpdateMode sollBelegMode = SollBelegUpdateMode.Cancelled;
            var belegSaveMessageMode = (BelegSaveMessageMode)MdeBuilder.MdeBelegart
                .GetProperty<short>(MdeBelegartProperty.BelegSaveMessageModeModeProperty);
            // This default covers a property value that matches no case, so an unknown mode falls
            // back to the simple confirmation.
            BelegSaveMessageMode retFromBelegArt = BelegSaveMessageMode.ShowSimpleMessage;

            // additional Mode Dependency

            // Mode SollbelegAbarbeitung, Evaluation Output   
            switch (belegSaveMessageMode)
            {
                case BelegSaveMessageMode.ShowMessageAsIs:
                    // The extended three-way dialog is only worth showing when a real, non-virtual
                    // source document still has unfulfilled lines. In every other case the simple
                    // yes/no confirmation is enough.
                    if (MdeBuilder.SollBeleg is { } && MdeBuilder.SollBeleg.Positionen.Exists((a) => a.Fullfilled == false) && !MdeBuilder.SollbelegVirtual())
                        retFromBelegArt = BelegSaveMessageMode.ShowMessageSollbelegAbarbeitung;
                    else
                        retFromBelegArt = BelegSaveMessageMode.ShowSimpleMessage;
                    break;
                case BelegSaveMessageMode.ShowMessageSollbelegAbarbeitung:
                    // Unlike ShowMessageAsIs, this mode does not check fulfilment or the virtual
                    // flag. Any source document leads to the three-way dialog.
                    retFromBelegArt = (MdeBuilder.SollBeleg is { })
                        ? BelegSaveMessageMode.ShowMessageSollbelegAbarbeitung
                        : BelegSaveMessageMode.ShowSimpleMessage;
                    break;
                case BelegSaveMessageMode.ShowSimpleMessage:
                    retFromBelegArt = BelegSaveMessageMode.ShowSimpleMessage;
                    break;
                case BelegSaveMessageMode.ShowMessageForceSave:
                    sollBelegMode = MdeBuilder.SollBeleg is { } ? SollBelegUpdateMode.Update : SollBelegUpdateMode.Save;
                    return sollBelegMode;
                case BelegSaveMessageMode.ShowMessageForceSaveNoSollbelegAbarbeitung:
                    sollBelegMode = SollBelegUpdateMode.Save;
                    return sollBelegMode;

            }

            // show ask

            switch (retFromBelegArt)
            {
                case BelegSaveMessageMode.ShowMessageSollbelegAbarbeitung:
                {
                    OptionsPopUpPage confirmPopUp = new OptionsPopUpPage(AppResources.ErrorSollBelegNotDone)
                    {
                        YesCaption = AppResources.CaptionSpeichern,
                        YesColor = ((Color)Xamarin.Forms.Application.Current.Resources["Success"]),
                        YesTextColor = Color.White,
                        YesIcon = "\uE161",
                        NoCaption = AppResources.CaptionSpeichernUndBeenden,
                        NoColor = Color.White,
                        NoTextColor = ((Color)Xamarin.Forms.Application.Current.Resources["Success"]),
                        NoBorderColor = ((Color)Xamarin.Forms.Application.Current.Resources["Success"]),
                        NoIcon = "\uE161",
                        CancelCaption = AppResources.Cancel,
                        CancelColor = Color.White,
                        CancelTextColor = ((Color)Xamarin.Forms.Application.Current.Resources["Error"]),
                        CancelBorderColor = ((Color)Xamarin.Forms.Application.Current.Resources["Error"]),
                        CancelIcon = "\uE5C9"
                    };
                    confirmPopUp.YesCommand = new Command(() => confirmPopUp.ReturnResult(SollBelegUpdateMode.Save));
                    confirmPopUp.NoCommand = new Command(() => confirmPopUp.ReturnResult(SollBelegUpdateMode.SaveAndGo));
                    confirmPopUp.CancelCommand = new Command(() => confirmPopUp.ReturnResult(null));

                    await Rg.Plugins.Popup.Services.PopupNavigation.Instance.PushAsync(confirmPopUp);

                    var tr = await confirmPopUp.GetResult();
                    // A cancel or any non-enum result from the popup maps to Cancelled, so callers
                    // only ever see a SollBelegUpdateMode value.
                    sollBelegMode = tr is SollBelegUpdateMode selectedMode ? selectedMode : SollBelegUpdateMode.Cancelled;

                    // PopAllAsync can throw when the popup stack is already empty or was closed
                    // elsewhere. That is ignored so the chosen mode is still returned.
                    try
                    {
                        await Rg.Plugins.Popup.Services.PopupNavigation.Instance.PopAllAsync();
                    }
                    catch (Exception)
                    {
                    }
                    break;
                }
                case BelegSaveMessageMode.ShowSimpleMessage:
                {
                    bool tr = await DialogService.ShowConfirmationDialogAsync(AppResources.ConfirmSaveBeleg);

                    if (tr == false)
                    {
                        sollBelegMode = SollBelegUpdateMode.Cancelled;
                        return sollBelegMode;
                    }
                    else
                    {
                        // Save sollBeleg  
                        if (MdeBuilder.SollBeleg is { })
                        {
                            if (MdeBuilder.SollBeleg.Positionen.Exists((a) => a.Fullfilled == false))
                                sollBelegMode = SollBelegUpdateMode.Update;
                            else
                                sollBelegMode = SollBelegUpdateMode.Save;
                        }
                        else
                            sollBelegMode = SollBelegUpdateMode.Save;
                    }
                    break;
                }
            }

            return sollBelegMode;
        }
#endif
        #endregion
    }
}
