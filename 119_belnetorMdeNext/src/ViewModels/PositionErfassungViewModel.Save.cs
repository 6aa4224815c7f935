using Xamarin.Essentials;
using Xamarin.Forms;
using belnetor.Extensions.Data;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using System;
using System.Linq;
using System.Threading.Tasks;

namespace belnetor.Mde.Next.ViewModels
{
    public partial class PositionErfassungViewModel : MdeBaseViewModel
    {
        /// <summary>
        /// Aktuallisiert das Quellbeleg Dokument.
        /// </summary>
        public async Task SaveAllPositionsAsync(BelegSaveMode belegSaveMode)
        {
            try
            {
                if (_inKommProcess)
                {
                    ShowInfo(AppResources.ErrorBelegInKommProcess);
                }
                else if (MdeBuilder.InOnlineProduktionMode)
                {
                    ShowInfo(AppResources.ErrorBelegInOnlineProduction);
                }
				else if (SaveEnabled)
				{
					//Prüft ob im "Menge" Eingabefeld noch ein nicht übernommener Mengenvorschlagwert steht.
					//Nur dann wird die eingegebene Menge als Vorschlag dann übernommen.
                    var requestToApply = !string.IsNullOrWhiteSpace(Menge) && Menge != MdeBelegPosition.Menge.ToString()
                        || !string.IsNullOrWhiteSpace(MdeBelegPosition.Artikelnummer) && MdeBelegPosition.Menge > 0 &&
                        !MdeBuilder.MdeBeleg.PositionenFlattern().Contains(MdeBelegPosition);

					// If the user accepts, only the pending quantity is applied and the save stops
					// here; saving must then be started again.
					if (requestToApply)
                    {
                        var message = AppResources.MessageApplyChanges2CurrentPosition;
                        var applyChanges2CurrentPosition = await DialogService.ShowConfirmationDialogAsync(message);
                        if (applyChanges2CurrentPosition)
                        {
                            HandleMengeInputCommand.Execute(null);
                            return;
                       }
                    }

                    //Für Dialog-Mode muss ggf. erst der SollBeleg geladen/neu angelegt werden 
                    if (MdeBuilder.SollBeleg != null)
                    {
#if OTHER_VERSION // MdeBelegBuilderBase.IsSollBelegExist exists nowhere
                        var belegLoaded = await MdeBuilder.IsSollBelegExist();
                        if (!belegLoaded)
                        {
                            if (!MdeBuilder.SollbelegVirtual()) //schweigen
								ShowExclamation(AppResources.SollbelegNotFound);
                        }
#endif

                        // The target document's position status is synced before the update mode
                        // is asked for, and even when it could not be loaded, so validation and
                        // saving see current positions.
                        await MdeBuilder.SyncSollBelegPositionsStatus(
							MdeBuilder.SollBeleg, new Behaviors.SuggestPositionBehavior() {
                            MultiPosVorschlag = 1, LagerplatzIdStartPoint =
                           MdeBelegPosition != null ? MdeBelegPosition.LagerPlatzID : 0 });

					}
                    // Only a manual save asks for the update mode; every other mode uses Auto
                    // without a prompt.
                    var soll_update_mode = belegSaveMode == BelegSaveMode.Saving ?
						(await DialogService.ShowConfirmationDialogAsync(AppResources.ConfirmSaveBeleg) ? SollBelegUpdateMode.Auto : SollBelegUpdateMode.Abort) :
						SollBelegUpdateMode.Auto;

					if (soll_update_mode == SollBelegUpdateMode.Abort)
					{
						SetFocus(null);
						return;
					}

					var validation_ok = await MdeBuilder.ValidateEvent(
                        BelegartenSubmitEvents.SubmitSave, soll_update_mode.ToString());

					if (!validation_ok)
					{
						SetFocus(null);
						return;
					}

					// A minimized save skips the parts list request and, further down, the custom
					// fields, load carrier and signature steps.
#if OTHER_VERSION // RequestSollBelegPpsStueckliste and a position-less RequestZielLagerplatz() exist nowhere
					if (belegSaveMode != BelegSaveMode.AutoSaveIfRequired)
						await MdeBuilder.RequestSollBelegPpsStueckliste();

					var zielLgpl = await RequestZielLagerplatz();

                    // With no target storage location the save is abandoned without a message and
                    // without saving.
                    if (zielLgpl == null)
                    {
                        return;
                    }
#endif

                    if (belegSaveMode != BelegSaveMode.AutoSaveIfRequired)
					{
						/***************************************************/
						/* Unterbrechen falls Benutzerdef. Felder eingegeben werden sollen. */
						var userFieldService = new UserFieldsService(Navigation);

						// The fields are edited on a clone and written back only when the dialog
						// finishes, so cancelling leaves the document's own fields unchanged.
						UserDefinedFieldsCollection clonedCollection =
							MdeBuilder.MdeBeleg.UserDefinedFields.Clone();

						bool userFieldsFinished = await userFieldService.RequestUserFields(
														UserFieldAnzeigeModus.ManuelleErfassung, MdeBuilder,
														MdeBuilder.MdeBeleg.UserDefinedFieldsClassName,
														clonedCollection, null, AppResources.CaptionUserFields, TitleCaption2);
						if (!userFieldsFinished) return;

						MdeBuilder.MdeBeleg.UserDefinedFields = clonedCollection;


						/***************************************************/
						/* Unterbrechen falls Zuweisung Lade-Einheit, Ladungsträgerart und -nummer verlangt wird.*/
						var ldService = new LadungstraegerDataProvider(Navigation);
						var ldFinished = await ldService.RequestLadungstraeger(MdeBuilder, TitleCaption2);
						if (!ldFinished) return;



						/***************************************************/
						/* Unterbrechen falls Signatur-Erfassung verlangt wird.*/
						var signatureFinished = await RequestSignature();
						if (!signatureFinished) return;
					}

                    // The capture end is stored without milliseconds, so the duration below is
                    // computed from that truncated value. Example: begin 10:00:00, end 10:02:30.7
                    // gives an end of 10:02:30 and a duration of 150 seconds; a missing begin
                    // gives 0.
                    MdeBuilder.MdeBeleg.MdeErfassungEnde = DateTime.Now.StripMilliseconds();
                    MdeBuilder.MdeBeleg.MdeErfassungDauer =
                        (decimal)((MdeBuilder.MdeBeleg.MdeErfassungEnde - MdeBuilder.MdeBeleg.MdeErfassungBeginn).GetValueOrDefault().TotalSeconds);

                    //Abschluss/Drop-Flag der Belegposition falls erforderlich Summenmenge 
                    //neu berechnen und Datensätze in Lieferscheint anhand Soll-Beleg prüfen. 
                    var saved = await MdeBuilder.SaveBeleg(soll_update_mode,
												(SollBelegSperrMode)MdeBuilder.MdeBelegart.SollbelegSperrModus.GetValueOrDefault());

                    if (saved)
					{
						ChangeBarBackgroundColor(null);

                        // The page is popped before the result is set, so whoever awaits the
                        // result resumes only after navigation returns. The result is flagged when
                        // the save was not manual. A second save while the page is popping is
                        // ignored.
                        if (_saved) return;
                        _saved = true;
                        await Navigation.PopAsync();
                        _taskCompletionSource.SetResult(new BelegErfasungResultMessage(
							ValidationMessageType.Success, AppResources.CaptionBelegSaved, belegSaveMode != BelegSaveMode.Saving));
                    }
                }
            }
            catch (Exception e)
            {
                // Any exception from the dialogs, validation or saving is shown as an error
                // message only, and the result is never set.
                ShowError(e.Message);
            }
        }
    }
}
