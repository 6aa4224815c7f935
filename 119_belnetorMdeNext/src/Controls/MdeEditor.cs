/*
 * An editor control that copies the software-keyboard setting from the registered settings service
 * once, when it is constructed.
 */
using Xamarin.Forms;
using belnetor.Mde.Next.Data.Services;
using Microsoft.Extensions.DependencyInjection;

namespace belnetor.Mde.Next.Controls
{
    public class MdeEditor : Editor
    {
        public bool UseSoftwareKeyboard { get; set; }
        public MdeEditor()
        {
            UseSoftwareKeyboard = Startup.ServiceProvider.GetService<ISettingsService>().UseSoftwareKeyboard;
        }
    }
}
