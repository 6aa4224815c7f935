using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Configuration.CommandLine;
using Microsoft.Extensions.Configuration.Json;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Http;

using belnetor.Extensions.Http;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;

using SignaturePad.Forms;

using belnetor.Mde.Next.Views;
using belnetor.Mde.Next.ViewModels;

using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Data;
using belnetor.Extensions.Data;
using Microsoft.Extensions.Configuration.Memory;
using Plugin.Connectivity;
using belnetor.Extensions.DataSync;
using belnetor.Extensions.DataSync.Models;
using Xamarin.Essentials;
using Xamarin.CommunityToolkit.Extensions;
using System.Data.SqlTypes;
using Microsoft.Extensions.Hosting;
using belnetor.Extensions.Services;
using MvvmHelpers;
using MvvmHelpers.Commands;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json.Linq;
using Microsoft.Extensions.Logging.Abstractions;
using Newtonsoft.Json;
using NfcReader.Context;
using System.Runtime.ExceptionServices;
using System.ComponentModel.DataAnnotations;
using belnetor.Mde.Next.SqliteData.Client;
using belnetor.Mde.Next.SqliteData.Contexts;

namespace belnetor.Mde.Next
{
    // Learn more about making custom code visible in the Xamarin.Forms previewer
    // by visiting https://aka.ms/xamarinforms-previewer
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class App : Application
    {
    }
}
