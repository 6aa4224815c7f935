/*
 * Builds the user-defined field values for a document position and lets the user confirm them in a
 * dialog. The field definitions come from the local connection for the current Mandant, the
 * builder's Belegart Kennzeichen, the class name and the display mode. For each definition an
 * InitUserfield event is run through the builder, and a non-blank answer replaces the field's
 * value. A UserFieldsPage is then pushed onto the navigation stack, and the OK or cancel choice
 * from the page comes back as the method's result.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using belnetor.Extensions.Data;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Views;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Services
{
    public class UserFieldsService : BaseDataProvider
    {
        public UserFieldsService(INavigation navigation) : base(navigation)
        {
        }

        public async Task<bool> RequestUserFields(UserFieldAnzeigeModus mode, MdeBelegBuilderBase mdeBuilder, string className, UserDefinedFieldsCollection userFields, MdeBelegPosition mdePos, string titleCaption, string subTitle)
        {

            // Im ersten Schritt werden alle Felder durchsucht, und die Standardwerte gesetzt
            var userFieldsDefined = MdeBelegartenData.GetDefinedUserFields(SettingsService.LocalConnection, null, SettingsService.Mandant, mdeBuilder.MdeBelegart.Kennzeichen, className, mode);
            // Contains is passed the trimmed, lower-case definition name. When no definition
            // matches the collection, no event runs and no page opens, and true is returned as if
            // the user had confirmed.
            if (!userFieldsDefined.Any(a => userFields.Contains(a.Field.Trim().ToLower()))) return true;

            foreach (var field in userFieldsDefined)
            {
                var fieldValue = userFields[field.Field];

                // Event InitUserField! mit den aktuellen Werten pro Datenfeld
                MdeBelegartenEventRequest initFieldRequest = mdeBuilder._belegartenEventsService.GetRequest(mdeBuilder, mdePos);
                // The event name joins the event constant, the class name and the field name with
                // dots, for example "<InitUserfield>.Kopf.Z1" for class "Kopf" and field "Z1".
                initFieldRequest.EventName = string.Format("{0}.{1}.{2}", BelegartenInitFieldEvents.InitUserfield, className, fieldValue.Field);
                var responseInitField = await mdeBuilder.ProcessInitFieldEvent(initFieldRequest);
                // A null response or a blank Input keeps the value the field already has.
                if (responseInitField != null && !string.IsNullOrWhiteSpace(responseInitField.Input)) fieldValue.Value = responseInitField.Input;
            }

            var page = new UserFieldsPage(mdeBuilder, className, userFields, userFieldsDefined, mdePos, titleCaption, subTitle);
            await Navigation.PushAsync(page);

            // Übergabe von OK oder Abbruch aus dem Dialog
            var res = (bool)await page.ClosedTask;
            return res;
        }
    }
}
