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
	/// ChargenHelper). Document types without serial capture (SollSeriennummernModus 0) pass.
	/// </summary>
	public class SeriennummerHelper
	{
		public async Task<bool> RequestSeriennummern(INavigation navigation, MdeBelegBuilderBase builder, MdeBelegPosition mdePos, decimal mengeBasis)
		{
			if (builder.MdeBelegart.SollSeriennummernModus == 0)
				return true;

			var vm = new SeriennummernViewModel(navigation, builder, mdePos, mdePos.ArtikelItem, mdePos.ArtikelVariantItem, mdePos.LagerPlatzID, mengeBasis, true);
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
