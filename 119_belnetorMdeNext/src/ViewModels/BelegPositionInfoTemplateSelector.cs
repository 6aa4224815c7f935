/*
 * Picks the DataTemplate for each list item by its PosType: six position types each map to their
 * own template property, and every other type falls back to StandardPositionTemplate. Any template
 * property left unset makes the selector return null for the types that map to it.
 */
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.ViewModels;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    public class BelegPositionInfoTemplateSelector : DataTemplateSelector
    {
        public DataTemplate StandardPositionTemplate { get; set; }

        public DataTemplate KommisionierungStartTemplate { get; set; }
        public DataTemplate KommisionierungEndeTemplate { get; set; }
        public DataTemplate VerbundEndeTemplate { get; set; }
        public DataTemplate VerbundPositionTemplate { get; set; }
        public DataTemplate InventurLerrLagerplatzTemplate { get; set; }

        public DataTemplate OnlineProduktionHeaderTemplate { get; set; }

        public BelegPositionInfoTemplateSelector()
        {
        }

        /// <summary>
        /// The item must be a BelegPositionInfoViewModel: any other type makes the cast throw, and
        /// a null item fails when PosType is read. The checks run in order and the first match
        /// wins.
        /// </summary>
        protected override DataTemplate OnSelectTemplate(object item, BindableObject container)
        {
            var viewModel = (BelegPositionInfoViewModel)item;

            if (viewModel.PosType == MdePositionsType.KommissionierungStart) return KommisionierungStartTemplate;
            if (viewModel.PosType == MdePositionsType.KommissionierungEnde) return KommisionierungEndeTemplate;
            if (viewModel.PosType == MdePositionsType.VerbundEnde) return VerbundEndeTemplate;
            if (viewModel.PosType == MdePositionsType.VerbundPosition) return VerbundPositionTemplate;
            if (viewModel.PosType == MdePositionsType.InventurLerrLagerplatz) return InventurLerrLagerplatzTemplate;
            if (viewModel.PosType == MdePositionsType.OnlineProduktionKopf) return OnlineProduktionHeaderTemplate;

            return StandardPositionTemplate;
        }
    }
}
