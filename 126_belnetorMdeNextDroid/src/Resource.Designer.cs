#pragma warning disable 1591

[assembly:global::Android.Runtime.ResourceDesignerAttribute("belnetor.Mde.Next.Droid.Resource", IsApplication=true)]

namespace belnetor.Mde.Next.Droid
{
	
	
	[System.CodeDom.Compiler.GeneratedCodeAttribute("Xamarin.Android.Build.Tasks", "13.2.2.120")]
	public partial class Resource
	{
		
		static Resource()
		{
			global::Android.Runtime.ResourceIdManager.UpdateIdValues();
		}
	}
}
#pragma warning restore 1591
