/*
 * XAML markup extension that turns the embedded resource name in Source into an image loaded from
 * this assembly, or null when Source is unset.
 */
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using System.Reflection;

namespace belnetor.Mde.Next
{
	[ContentProperty("Source")]
	public class ImageResourceExtension : IMarkupExtension
	{
		public string Source { get; set; }

		public object ProvideValue(IServiceProvider serviceProvider)
		{
			if (Source == null)
				return null;
			
			return Xamarin.Forms.ImageSource.FromResource(Source, typeof(ImageResourceExtension).GetTypeInfo().Assembly);
		}
	}
}
