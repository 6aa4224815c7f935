using System.Drawing;
using Color = System.Drawing.Color;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using belnetor.Mde.Next.ViewModels;
using Xamarin.Forms.Extended;
using Rg.Plugins.Popup.Extensions;
using Xamarin.Essentials;
using Microsoft.Extensions.Configuration;
using Plugin.NFC;
using System.Net.NetworkInformation;
using Plugin.Connectivity.Abstractions;
using Plugin.Connectivity;
using belnetor.Mde.Next.Services;

namespace belnetor.Mde.Next.Views
{
    public partial class BelegPositionenPage : ContentPage
    {
    }
}
