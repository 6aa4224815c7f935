/*
 * Picks the standard template for stock items whose AuspraegungId is 0 and the variant template
 * for any other id, e.g. 3.
 */
using belnetor.Mde.Next.Data;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Tools
{
    public class ArtikelBestandDataTemplateSelector : DataTemplateSelector
    {
        public DataTemplate StandardTemplate { get; set; }
        public DataTemplate VariantenTemplate { get; set; }

        protected override DataTemplate OnSelectTemplate(object item, BindableObject container)
        {
            return ((ArtikelBestandItem)item).AuspraegungId == 0 ? StandardTemplate : VariantenTemplate;
        }
    }
}
