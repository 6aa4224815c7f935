namespace belnetor.Mde.Next.Resources
{
    /// <summary>The image extension under the xmlns "resource:" that some pages use for it.</summary>
    [Xamarin.Forms.ContentProperty("Source")]
    public class ImageResourceExtension : belnetor.Mde.Next.ImageResourceExtension
    {
    }
}
