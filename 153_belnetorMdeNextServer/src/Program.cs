using System.Text.Json.Serialization;
using belnetor.Data;
using belnetor.Data.Sync;
using belnetor.MdeNext.Server.Controllers;
using MudBlazor.Services;
using Serilog;

namespace belnetor.MdeNext.Server;

/// <summary>
/// Start of the MdeNext application server: Web API for the MdeNext app, Swagger and the
/// Blazor Server admin pages. The address comes from the setting "Urls" (appsettings.json).
/// </summary>
public class Program
{
    public static void Main(string[] args)
    {
        var builder = WebApplication.CreateBuilder(args);

        builder.Host.UseSerilog((context, configuration) => configuration
            .ReadFrom.Configuration(context.Configuration)
            .WriteTo.Console());

        // The package assets (MudBlazor) are served from the build output as well.
        builder.WebHost.UseStaticWebAssets();

        builder.Services.AddControllers()
            .AddJsonOptions(options =>
            {
                // WaageConfigRequest / WaageConfigDto carry public fields.
                options.JsonSerializerOptions.IncludeFields = true;
                options.JsonSerializerOptions.Converters.Add(new JsonStringEnumConverter());
            });
        builder.Services.AddEndpointsApiExplorer();
        builder.Services.AddSwaggerGen(c => c.SchemaFilter<EnumSchemaFilter>());

        builder.Services.AddRazorPages();
        builder.Services.AddServerSideBlazor();
        builder.Services.AddMudServices();

        builder.Services.AddAbaDataServices();
        builder.Services.AddSingleton<SyncHandler>();

        Bootstrap.BoostrapDapper();

        var app = builder.Build();

        app.UseSwagger();
        app.UseSwaggerUI();

        app.UseStaticFiles();
        app.UseRouting();

        app.MapControllers();
        app.MapBlazorHub();
        app.MapFallbackToPage("/_Host");

        app.Run();
    }
}
