/*
 * Checks how the update endpoints choose and send app files. The tests write files into an Update
 * folder under the test binaries, and the server picks the newest version per platform, .apk for
 * Android and .msixbundle for Windows. Both tests write into the same folder and leave their files
 * behind, and either order still yields 1.10.0.
 */
using System.IO.Compression;
using System.Net.Http.Json;

namespace MdeNextServer.Tests;

[Collection("server")]
public class UpdateTests(ServerFixture server)
{
    [Fact]
    public async Task The_newest_app_file_is_found_and_sent_gzipped_per_platform()
    {
        var folder = Path.Combine(AppContext.BaseDirectory, "Update");
        Directory.CreateDirectory(folder);
        File.WriteAllText(Path.Combine(folder, "belnetor.mde.next.1.4.2.apk"), "apk 1.4.2");
        // 1.10.0 must win over 1.4.2 and 1.5.0, which a plain text comparison would get wrong
        // because "1.4" sorts after "1.1".
        File.WriteAllText(Path.Combine(folder, "belnetor.mde.next.1.10.0.apk"), "apk 1.10.0");
        File.WriteAllText(Path.Combine(folder, "belnetor.mde.next.1.5.0.msixbundle"), "msix 1.5.0");

        // GetLatestVersion answers plain text, whereas GetVersionAPK below answers a JSON string.
        Assert.Equal("1.10.0", await server.Client.GetStringAsync("api/update/GetLatestVersion/Android"));
        // The app names the platform "Windows".
        Assert.Equal("1.5.0", await server.Client.GetStringAsync("api/update/GetLatestVersion/Windows"));

        // The app's own update calls take the newest Android file; the app reads the version as a JSON string.
        Assert.Equal("1.10.0", await server.Client.GetFromJsonAsync<string>($"api/update/GetVersionAPK/{ServerFixture.Conn}"));

        // Asking for 1.4.2 returns that exact file, not the newest one, and its body is
        // gzip-compressed.
        var response = await server.Client.PostAsync("api/update/GetApp/Android/1.4.2", null);
        response.EnsureSuccessStatusCode();
        using var gzip = new GZipStream(await response.Content.ReadAsStreamAsync(), CompressionMode.Decompress);
        Assert.Equal("apk 1.4.2", await new StreamReader(gzip).ReadToEndAsync());
    }

    [Fact]
    public async Task A_tag_number_before_the_version_of_an_app_file_is_not_taken_for_its_version()
    {
        var folder = Path.Combine(AppContext.BaseDirectory, "Update");
        Directory.CreateDirectory(folder);
        // Here x86 sits between the app name and the version. Only the trailing 1.10.0 counts, so
        // the latest Android version stays 1.10.0.
        File.WriteAllText(Path.Combine(folder, "belnetor.mde.next_x86_1.10.0.apk"), "apk x86 1.10.0");

        Assert.Equal("1.10.0", await server.Client.GetStringAsync("api/update/GetLatestVersion/Android"));
    }
}
