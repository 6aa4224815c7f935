using belnetor.Extensions.Data;
using belnetor.Extensions.Http;
using belnetor.Mde.Next.Behaviors;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Views;
using MvvmHelpers;
using System;
using System.Threading.Tasks;
using Xamarin.Essentials;

namespace belnetor.Mde.Next.ViewModels
{
    public partial class PositionErfassungViewModel : MdeBaseViewModel
    {
        #region Delayed fields
        /// <summary>
        /// Errors are shown to the user rather than thrown, since these run detached from the UI
        /// event.
        /// </summary>
        async Task DelayedArtikelInput()
        {
            try
            {
                // Yields once so the handler runs after the current input event has finished.
                await Task.Delay(1);
                if (!string.IsNullOrWhiteSpace(VENummer))
                {
                    await HandleArtikelInput();
                    await ShowPositionInfo(true);
                }
            }
            catch (Exception ex)
            {
                ShowError(ex.Message);
            }
        }
        /// <summary>
        /// Auto-fills the scan field from the current position's article, only while the field is
        /// still empty and the document type property 10047 equals 2.
        /// </summary>
        async Task DelayedArtikelAutoComplete()
        {
            try
            {
                if (!string.IsNullOrWhiteSpace(VENummer))
                    return;
                if (string.IsNullOrWhiteSpace(MdeBelegPosition?.Artikelnummer) || MdeBuilder.MdeBelegart.GetProperty<short>(10047) != 2)
                    return;
                // Waits before filling; if the position changed or lost its article meanwhile, the
                // field stays as it was but the article input still runs.
                await Task.Delay(150);
                if (MdeBelegPosition != null && string.IsNullOrWhiteSpace(MdeBelegPosition.Artikelnummer) == false)
                    VENummer = string.Format("{0}:{1}", MdeBelegPosition.Artikelnummer, MdeBelegPosition.AuspraegungID);
                await HandleArtikelInput();
                await ShowPositionInfo(true);
            }
            catch (Exception ex)
            {
                ShowError(ex.Message);
            }
        }
        async Task DelayedMenge()
        {
            await SubmitMengeInput(null);
        }
        async Task DelayedShowPositions()
        {
            await ShowPositions();
        }

#if OTHER_VERSION // other version: needs members that exist nowhere; nothing calls DelayedStartOnlineProduktion
        async Task DelayedStartOnlineProduktion()
        {
            MdeBeleg subBeleg = await MdeBuilder.RequestSollBelegPpsStueckliste(true, true, true, this.MdeBelegPosition, this.MdeBelegPosition.ArtikelItem, MdeBelegPosition.ArtikelVariantItem, this.MdeBelegPosition.Lagerplatz);
            // A null sub-document leaves the screen unchanged; the production start is then not
            // done.
            _ppsSubBeleg = subBeleg;
            if (this._ppsSubBeleg != null)
            {
                // The current position is completed before the online document starts, so it is
                // not counted in the new one.
                await AfterPositionErfassungDone();
                MdeBuilder.StartPpsOnlineBeleg(_ppsSubBeleg);
                await SuggestNextPosition(new SuggestPositionBehavior(), false);
                OnPropertyChanged("ShowOnlineProdStart");
                OnPropertyChanged("ShowOnlineProdEnde");
                OnPropertyChanged("OnlineProdBezeichnung");
                OnPropertyChanged("ShowOnlineKomm");
                OnPropertyChanged("ShowOnlineKommMaster");
            }
        }
#endif

        /// <summary>
        /// With any position of the target document not fulfilled, ending needs the user's
        /// confirmation; cancel keeps production running.
        /// </summary>
        async Task DelayedEndOnlineProduktion()
        {
            if (this.MdeBuilder.SollBeleg != null && this.MdeBuilder.SollBeleg.Positionen.Exists((a) => a.Fullfilled == false))
            {
                var result = await DialogService.ShowConfirmationDialogAsync(AppResources.ConfirmationOnlineProduktionOpenPositions);
                if (result == false)
                    return;
            }
            MdeBuilder.FinishPpsOnlineBeleg();
            await SuggestNextPosition(new SuggestPositionBehavior(), false);
            // Refreshes the bindings that depend on the online production state, same set as on
            // start.
            OnPropertyChanged("ShowOnlineProdStart");
            OnPropertyChanged("ShowOnlineProdEnde");
            OnPropertyChanged("OnlineProdBezeichnung");
            OnPropertyChanged("ShowOnlineKomm");
            OnPropertyChanged("ShowOnlineKommMaster");
        }
        #endregion
    }
}
