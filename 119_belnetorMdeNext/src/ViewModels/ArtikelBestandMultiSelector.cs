/*
 * Chooses the row template for an article list: items whose AuspraegungId is 0 get
 * ArtikelBestandTemplate, and all others get ArtikelVariantenBestandTemplate.
 */
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    public class ArtikelBestandMultiSelector : DataTemplateSelector
    {
        public DataTemplate ArtikelBestandTemplate { get; set; }
        public DataTemplate ArtikelVariantenBestandTemplate { get; set; }

        protected override DataTemplate OnSelectTemplate(object item, BindableObject container)
        {
            // The cast throws for any item that is not an ArtikelSelectViewModel.
            var artBst = (ArtikelSelectViewModel)item;

            if (artBst.Item.AuspraegungId == 0)
                return ArtikelBestandTemplate;
            else
                return ArtikelVariantenBestandTemplate;


        }
    }
}
