// Command stands in both MvvmHelpers.Commands and Xamarin.Forms, which the view models import together.
global using Command = Xamarin.Forms.Command;
