/*
 * Builds the header user-field inputs for the current document through a UserFieldsHelper and
 * hands the resulting field list to the page.
 */
using System;
using System.Threading.Tasks;
using belnetor.Extensions.Data;
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.ViewModels;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    /// <summary>TabbedPage mit Beleginfos bzw. Memo.</summary>
    public partial class BelegKopfInfoPage : TabbedPage
    {
        private async Task LoadUserFields()
        {
            // The direct cast throws InvalidCastException if MdeBuilder.MdeBeleg does not derive
            // from UserDefinedFieldEntityBase.
            var ufh = new UserFieldsHelper(Navigation,
               this.MdeBuilder,
               null,
               ((UserDefinedFieldEntityBase)MdeBuilder.MdeBeleg).UserDefinedFieldsClassName,
               _userfields,
               UserFieldsStack);
            await ufh.InitUserFields(UserFieldAnzeigeModus.Kopf, null);
            // Read only after the awaited initialization, so the helper's filled list is taken.
            UserFields2Show = ufh.UserFields2Show;
            // Notifies bindings on NoUserFields once UserFields2Show has been replaced.
            OnPropertyChanged(nameof(NoUserFields));
        }
    }
}
