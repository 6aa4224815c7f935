using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Views;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Builders
{
	/// <summary>
	/// Asks for the serial numbers of a position on the serial-number page (the sibling of
	/// ChargenHelper). Document types without serial capture (NachweispflichtModus 0) and articles
	/// without serial numbers pass. The page shows the bin's serial stock and the serials already captured.
	/// </summary>
	public class SeriennummerHelper
	{
		public async Task<bool> RequestSeriennummern(INavigation navigation, MdeBelegBuilderBase builder, MdeBelegPosition mdePos, decimal mengeBasis)
		{
			if (builder.MdeBelegart.NachweispflichtModus == 0 || mdePos.Nachweispflicht.GetValueOrDefault() == 0)
				return true;

			var vm = new SeriennummernViewModel(navigation, builder, mdePos, mdePos.ArtikelItem, mdePos.ArtikelVariantItem, mdePos.LagerPlatzID, mengeBasis, true);
			var bestand = await new DataProviders.SeriennummerDataProvider(navigation).GetLagerbestand(mdePos.Artikelnummer, mdePos.AuspraegungID, mdePos.LagerPlatzID);
			vm.SetBestandSerien(bestand ?? Enumerable.Empty<SeriennummerItem>(), null);
			vm.SetErfasstSerien(mdePos.Referenzen.SelectMany(r => r.Serien).Select(s => new SeriennummerItem { Artikelnummer = mdePos.Artikelnummer, AuspraegungId = mdePos.AuspraegungID, Seriennummer = s.Seriennummer }).ToList());
			await navigation.PushAsync(new SeriennummerPage(vm));
			var sns = await vm.ClosedTask as List<MdeBelegPositionReferenzSn>;
			if (sns == null)
				return false;

			var posRef = mdePos.Referenzen.FirstOrDefault();
			if (posRef == null)
			{
				posRef = new MdeBelegPositionReferenz { Parent = mdePos };
				mdePos.Referenzen.Add(posRef);
			}
			posRef.Serien = sns;
			return true;
		}
	}
}
