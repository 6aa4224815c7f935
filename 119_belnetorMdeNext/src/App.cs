/*
 * Builds one list-row cell in code: a vertical stack with a horizontal row and a thin separator
 * line below it. The row holds a left colour bar, a two-by-two grid of labels and a right colour
 * bar. The bars and labels bind to FarbeIdHex, FarbeIdHexSecond and Feld1 to Feld4 on whatever
 * object becomes the cell's binding context. Text and separator colours are read from
 * Application.Current.Resources when the cell is built, so the keys BlueDarkest, GrayDarker and
 * BlueLight must hold Color values before the first call.
 */
using Xamarin.Forms;

namespace belnetor.Mde.Next
{
	public partial class App : global::Xamarin.Forms.Application
	{
		private sealed partial class BelegTemplateLoader
		{
			/// <summary>
			/// Each call builds and returns a new ViewCell with its own view tree, so no view is
			/// shared between rows.
			/// </summary>
			internal object LoadDataTemplate ()
			{
				var cell = new ViewCell ();

				var root = new StackLayout ();
				// Zero spacing keeps the separator directly under the row, with no gap between
				// them.
				root.SetValue (StackLayout.SpacingProperty, 0d);

				var row = new StackLayout ();
				row.SetValue (StackLayout.OrientationProperty, StackOrientation.Horizontal);
				row.SetValue (Layout.PaddingProperty, new Thickness (0));
				row.SetValue (View.MarginProperty, new Thickness (0));

				var leftBar = new BoxView ();
				leftBar.SetValue (View.MarginProperty, new Thickness (0));
				// The bar's colour comes from the bound item, so each row can show its own colour.
				leftBar.SetBinding (VisualElement.BackgroundColorProperty, new Binding ("FarbeIdHex"));
				leftBar.SetValue (VisualElement.WidthRequestProperty, 10d);
				// Fill stretches the 10-unit bar to the full height of the row, which the grid's
				// content sets.
				leftBar.SetValue (View.VerticalOptionsProperty, LayoutOptions.Fill);
				row.Children.Add (leftBar);

				var content = new StackLayout ();
				content.SetValue (View.HorizontalOptionsProperty, LayoutOptions.FillAndExpand);

				var grid = new Grid ();
				grid.SetValue (View.HorizontalOptionsProperty, LayoutOptions.FillAndExpand);
				// The padding is left 10, top 8, right 20 and bottom 12, so the text sits further
				// from the right bar than from the left.
				grid.SetValue (Layout.PaddingProperty, new Thickness (10, 8, 20, 12));
				grid.SetValue (View.MarginProperty, new Thickness (0));
				grid.SetValue (Grid.RowSpacingProperty, 2d);
				// The star column takes whatever width is left after the Auto column is sized to
				// the wider of Feld2 and Feld4.
				grid.ColumnDefinitions.Add (new ColumnDefinition { Width = new GridLength (1, GridUnitType.Star) });
				grid.ColumnDefinitions.Add (new ColumnDefinition { Width = GridLength.Auto });
				// Row heights are fixed at 24 and 22. With 2 units of row spacing and 8 + 12 of
				// padding, the grid is 24 + 2 + 22 + 20 = 68 units tall whatever the text.
				grid.RowDefinitions.Add (new RowDefinition { Height = new GridLength (24) });
				grid.RowDefinitions.Add (new RowDefinition { Height = new GridLength (22) });

				var field1 = new Label ();
				field1.SetValue (Grid.RowProperty, 0);
				field1.SetValue (Grid.ColumnProperty, 0);
				field1.SetBinding (Label.TextProperty, new Binding ("Feld1"));
				field1.SetValue (Label.FontSizeProperty, 18d);
				field1.SetValue (Label.FontAttributesProperty, FontAttributes.Bold);
				// The cast requires the resource to be a Color; any other type fails here when the
				// cell is built.
				field1.TextColor = (Color) Application.Current.Resources["BlueDarkest"];
				field1.SetValue (Label.LineBreakModeProperty, LineBreakMode.TailTruncation);
				field1.SetValue (View.HorizontalOptionsProperty, LayoutOptions.FillAndExpand);
				grid.Children.Add (field1);

				var field2 = new Label ();
				field2.SetValue (Grid.RowProperty, 0);
				field2.SetValue (Grid.ColumnProperty, 1);
				field2.SetBinding (Label.TextProperty, new Binding ("Feld2"));
				field2.SetValue (Label.FontSizeProperty, 16d);
				field2.TextColor = (Color) Application.Current.Resources["GrayDarker"];
				field2.SetValue (Label.LineBreakModeProperty, LineBreakMode.NoWrap);
				field2.SetValue (View.HorizontalOptionsProperty, LayoutOptions.FillAndExpand);
				// End alignment pushes Feld2 against the right edge of the Auto column.
				field2.SetValue (Label.HorizontalTextAlignmentProperty, TextAlignment.End);
				grid.Children.Add (field2);

				var field3 = new Label ();
				field3.SetValue (Grid.RowProperty, 1);
				field3.SetValue (Grid.ColumnProperty, 0);
				field3.SetBinding (Label.TextProperty, new Binding ("Feld3"));
				field3.SetValue (Label.FontSizeProperty, 16d);
				field3.TextColor = (Color) Application.Current.Resources["GrayDarker"];
				field3.SetValue (Label.LineBreakModeProperty, LineBreakMode.TailTruncation);
				field3.SetValue (View.HorizontalOptionsProperty, LayoutOptions.FillAndExpand);
				grid.Children.Add (field3);

				var field4 = new Label ();
				field4.SetValue (Grid.RowProperty, 1);
				field4.SetValue (Grid.ColumnProperty, 1);
				field4.SetBinding (Label.TextProperty, new Binding ("Feld4"));
				field4.SetValue (Label.FontSizeProperty, 16d);
				field4.TextColor = (Color) Application.Current.Resources["GrayDarker"];
				// Unlike the other labels, Feld4 uses WordWrap, but its row height stays fixed at
				// 22.
				field4.SetValue (Label.LineBreakModeProperty, LineBreakMode.WordWrap);
				field4.SetValue (View.HorizontalOptionsProperty, LayoutOptions.FillAndExpand);
				field4.SetValue (Label.HorizontalTextAlignmentProperty, TextAlignment.End);
				grid.Children.Add (field4);

				content.Children.Add (grid);
				row.Children.Add (content);

				var rightBar = new BoxView ();
				rightBar.SetValue (View.MarginProperty, new Thickness (0));
				rightBar.SetBinding (VisualElement.BackgroundColorProperty, new Binding ("FarbeIdHexSecond"));
				rightBar.SetValue (VisualElement.WidthRequestProperty, 10d);
				rightBar.SetValue (View.VerticalOptionsProperty, LayoutOptions.Fill);
				row.Children.Add (rightBar);

				root.Children.Add (row);

				var separator = new BoxView ();
				// The separator's colour is fixed from resources and is not bound, so it is the
				// same for every row.
				separator.BackgroundColor = (Color) Application.Current.Resources["BlueLight"];
				separator.SetValue (VisualElement.HeightRequestProperty, 1d);
				root.Children.Add (separator);

				cell.View = root;
				return cell;
			}
		}
	}
}
