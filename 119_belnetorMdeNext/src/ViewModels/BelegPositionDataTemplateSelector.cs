/*
 * Picks the list template for a document position from its PosType code and falls back to
 * StandardPositionTemplate.
 */
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    public class BelegPositionDataTemplateSelector : DataTemplateSelector
    {
        public DataTemplate StandardPositionTemplate { get; set; }
        public DataTemplate SollBelegPositionTemplate { get; set; }
        public DataTemplate KommisionierungStartTemplate { get; set; }
        public DataTemplate KommisionierungEndeTemplate { get; set; }
        public DataTemplate VerbundEndeTemplate { get; set; }
        public DataTemplate VerbundPositionTemplate { get; set; }
        public DataTemplate InventurLerrLagerplatzTemplate { get; set; }
        public DataTemplate OnlineProduktionHeaderTemplate { get; set; }
        public DataTemplate OnlineProduktionEndeTemplate { get; set; }
        

        protected override DataTemplate OnSelectTemplate(object item, BindableObject container)
        {
            // The cast throws for any item that is not a BelegPositionViewModel.
            var pos = (BelegPositionViewModel)item;

            // Order matters here: codes 1000 to 1003 are tested before IstSollBelegBool, so those
            // rows keep their own templates even in a target document. Codes 2001, 3001 and 3002
            // come after that check, so they get SollBelegPositionTemplate whenever
            // Parent.IstSollBelegBool is true. Parent is read only for positions whose type is not
            // 1000 to 1003.
            if ((int)pos.MdeBelegPosition.PosType == 1001)
                return KommisionierungStartTemplate;
            else if ((int)pos.MdeBelegPosition.PosType == 1002)
                return KommisionierungEndeTemplate;
            else if ((int)pos.MdeBelegPosition.PosType == 1003)
                return VerbundEndeTemplate;
            else if ((int)pos.MdeBelegPosition.PosType == 1000)
                return VerbundPositionTemplate;
            else if (pos.MdeBelegPosition.Parent.IstSollBelegBool)
                return SollBelegPositionTemplate;
            else if ((int)pos.MdeBelegPosition.PosType == 2001)
                return InventurLerrLagerplatzTemplate;
            else if ((int)pos.MdeBelegPosition.PosType == 3001)
                return OnlineProduktionHeaderTemplate;
            else if ((int)pos.MdeBelegPosition.PosType == 3002)
                return OnlineProduktionEndeTemplate;
            else
                return StandardPositionTemplate;

        }
    }
}
