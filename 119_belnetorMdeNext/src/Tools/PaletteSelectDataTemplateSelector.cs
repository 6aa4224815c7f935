/*
 * Chooses a palette row template from two flags. Vater wins over Misch, so an item with both set
 * gets the father palette template, and an item with neither is shown as a palette position.
 */
using belnetor.Mde.Next.ViewModels;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Tools
{
    public class PaletteSelectDataTemplateSelector : DataTemplateSelector
    {
        public DataTemplate VaterPaletteTemplate { get; set; }
        public DataTemplate MischpaletteTemplate { get; set; }
        public DataTemplate PalettePositionTemplate { get; set; }

        protected override DataTemplate OnSelectTemplate(object item, BindableObject container)
        {
            // This is a direct cast, so any other item type throws InvalidCastException.
            var selectItem = (PaletteSelectFlatItem)item;

            if (selectItem.Vater)
            {
                return this.VaterPaletteTemplate;
            }
            else if (selectItem.Misch)
            {
                return this.MischpaletteTemplate;
            }
            else
            {
                return this.PalettePositionTemplate;
            }
        }
    }
}
