/*
 * Uses the standard template for palette stock items with AuspraegungId 0 and the variant template
 * for every other id.
 */
using belnetor.Mde.Next.Data;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Tools
{
    public class PalettenBestandDataTemplateSelector : DataTemplateSelector
    {
        public DataTemplate StandardTemplate { get; set; }
        public DataTemplate VariantenTemplate { get; set; }

        protected override DataTemplate OnSelectTemplate(object item, BindableObject container)
        {
            return ((PalettenBestandItem)item).AuspraegungId == 0 ? StandardTemplate : VariantenTemplate;
        }
    }
}
