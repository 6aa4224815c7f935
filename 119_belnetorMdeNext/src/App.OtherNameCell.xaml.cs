/*
 * Starts the host, then loads the XAML-defined app, and builds name-list cells in code: a bold
 * label bound to each item's Name above a thin separator, colored from app resources.
 */
using belnetor.Extensions.Hosting;
using belnetor.Mde.Next.Startup;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next
{
	[XamlCompilation(XamlCompilationOptions.Compile)]
	public partial class App : Application
	{
		public App(HostStartup hostStartup)
		{
			// Called before InitializeComponent, so host startup begins before the XAML loads.
			hostStartup.Start();
			InitializeComponent();
		}

		private static DataTemplate CreateNameCellTemplate()
		{
			// The factory runs for each cell created, so cells never share views.
			return new DataTemplate(CreateNameCell);
		}

		private static ViewCell CreateNameCell()
		{
			// Resource values are cast straight to Color, so a missing key throws.
			var nameLabel = new Label
			{
				TextColor = (Color)Current.Resources["BlueDarkest"],
				FontSize = 18,
				FontAttributes = FontAttributes.Bold
			};
			nameLabel.SetBinding(Label.TextProperty, "Name");

			var separator = new BoxView
			{
				BackgroundColor = (Color)Current.Resources["BlueLight"],
				HeightRequest = 1
			};

			return new ViewCell
			{
				View = new StackLayout
				{
					Padding = new Thickness(16, 4),
					Children =
					{
						new StackLayout
						{
							Padding = new Thickness(0, 6),
							Children = { nameLabel }
						},
						separator
					}
				}
			};
		}
	}
}
