/*
 * Loads the page's XAML at run time, then binds the named filter entry and list view to fields; a
 * nested loader holds parent values and the page.
 */
using belnetor.Mde.Next.Controls;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
	public partial class SeriennummerPage : ContentPage
	{
		private void __InitComponentRuntime()
		{
			// This must run first, because the FindByName lookups below only find elements once
			// the XAML tree has been built.
			this.LoadFromXaml(typeof(SeriennummerPage));
			SeriennummerFilter = this.FindByName<IconedEntry>("SeriennummerFilter");
			list = this.FindByName<ListView>("list");
		}

		private sealed partial class SeriennummernTemplateLoader
		{
			internal object[] parentValues;
			internal SeriennummerPage root;

			public SeriennummernTemplateLoader()
			{
			}
		}
	}
}
