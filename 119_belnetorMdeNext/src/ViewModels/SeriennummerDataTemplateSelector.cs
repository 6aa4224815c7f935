/*
 * Picks the cell template for each SeriennummerItemViewModel row: ErfasstTemplate when Mode is
 * Erfasst, otherwise BestandTemplate. Any other item type makes the cast throw.
 */
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    public class SeriennummerDataTemplateSelector : DataTemplateSelector
    {
        public DataTemplate ErfasstTemplate { get; set; }
        public DataTemplate BestandTemplate { get; set; }

        protected override DataTemplate OnSelectTemplate(object item, BindableObject container)
        {
            var model = (SeriennummerItemViewModel)item;
            if (model.Mode == SeriennummernMode.Erfasst)
                return ErfasstTemplate;
            return BestandTemplate;
        }
    }
}
