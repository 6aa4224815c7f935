/*
 * Builds the list cell for one recorded serial number in code: a colour strip, the upper-cased
 * serial number and a tappable delete icon, followed by a thin separator line. Every value comes
 * from bindings resolved against the cell's binding context, so one layout serves each item.
 * Colours are read from application resources while the cell is built, and a missing key or a
 * non-Color value makes the build throw. Each call returns a new cell with its own name scope.
 */
using Xamarin.Forms;
using Xamarin.Forms.Internals;

namespace belnetor.Mde.Next.Views
{
	public partial class SeriennummerPage : ContentPage
	{
		private sealed partial class SeriennummernTemplateLoader
		{
			internal object LoadDataTemplate()
			{
				var freigabeBox = new BoxView
				{
					Margin = 0,
					WidthRequest = 10,
					VerticalOptions = LayoutOptions.Fill,
				};
				// The strip's colour follows the item's FreigabeColor, and Fill stretches the
				// fixed 10-unit strip to the full row height.
				freigabeBox.SetBinding(VisualElement.BackgroundColorProperty, "FreigabeColor");

				var seriennummer = new Label
				{
					TextTransform = TextTransform.Uppercase,
					FontSize = 16,
					TextColor = (Color)Application.Current.Resources["BlueDarkest"],
					VerticalOptions = LayoutOptions.Center,
					LineBreakMode = LineBreakMode.TailTruncation,
				};
				// The label sits in the star column, and tail truncation cuts long serial numbers
				// short so they stay clear of the icon column.
				Grid.SetRow(seriennummer, 0);
				Grid.SetColumn(seriennummer, 0);
				seriennummer.SetBinding(Label.TextProperty, "Seriennummer");

				var deleteTap = new TapGestureRecognizer();
				// Binding the recognizer's command means a tap on the icon runs the item's
				// DeleteItemCommand; no CommandParameter is set, so the command receives null.
				deleteTap.SetBinding(TapGestureRecognizer.CommandProperty, "DeleteItemCommand");

				var icon = new Label
				{
					StyleId = "icon",
					Text = "\uE92E",
					TextColor = (Color)Application.Current.Resources["GrayDarker"],
					FontSize = 24,
					FontFamily = "MaterialIcons",
					VerticalOptions = LayoutOptions.Center,
					GestureRecognizers =
					{
						deleteTap
					}
				};
				Grid.SetRow(icon, 0);
				Grid.SetColumn(icon, 1);

				var cell = new ViewCell
				{
					View = new StackLayout
					{
						Spacing = 0,
						Padding = new Thickness(0),
						Children =
						{
							new StackLayout
							{
								Orientation = StackOrientation.Horizontal,
								Padding = 0,
								Margin = 0,
								Spacing = 0,
								Children =
								{
									freigabeBox,
									new StackLayout
									{
										HorizontalOptions = LayoutOptions.FillAndExpand,
										Padding = 0,
										Margin = 0,
										Spacing = 0,
										Children =
										{
											new Grid
											{
												// There is one row 25 units high; the star column
												// takes whatever width remains after the fixed
												// 25-unit icon column.
												HorizontalOptions = LayoutOptions.CenterAndExpand,
												Padding = new Thickness(10, 8, 12, 12),
												Margin = 0,
												RowSpacing = 0,
												RowDefinitions =
												{
													new RowDefinition { Height = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("25") },
												},
												ColumnDefinitions =
												{
													new ColumnDefinition { Width = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("*") },
													new ColumnDefinition { Width = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("25") },
												},
												Children =
												{
													seriennummer,
													icon
												}
											}
										}
									},
								},
							},
							new BoxView
							{
								BackgroundColor = (Color)Application.Current.Resources["BlueLight"],
								HeightRequest = 1,
								Margin = new Thickness(20, 0, 12, 0),
							}
						}
					}
				};

				// Each cell gets its own name scope, so the name "icon" resolves only within that
				// cell and rows do not clash.
				var nameScope = new NameScope();
				NameScope.SetNameScope(cell, nameScope);
				((INameScope)nameScope).RegisterName("icon", icon);

				return cell;
			}
		}
	}
}
