using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Xunit;

namespace RenrozoPaletten.Tests
{
    /// <summary>The licence edits of 098 under Xvfb: each message box that appears is noted by its title and answered with OK.</summary>
    public class LizenzTests
    {
        private static readonly Lazy<string> Display = new Lazy<string>(() =>
        {
            var xvfb = Process.Start(new ProcessStartInfo("Xvfb", ":95 -screen 0 1024x768x24 -nolisten tcp") { UseShellExecute = false, RedirectStandardError = true });
            AppDomain.CurrentDomain.ProcessExit += (s, e) => { if (!xvfb.HasExited) xvfb.Kill(); };
            AppDomain.CurrentDomain.DomainUnload += (s, e) => { if (!xvfb.HasExited) xvfb.Kill(); };
            Thread.Sleep(1000);
            Environment.SetEnvironmentVariable("DISPLAY", ":95");
            return ":95";
        });

        private static string Xdotool(string args)
        {
            var p = Process.Start(new ProcessStartInfo("xdotool", args) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true });
            var output = p.StandardOutput.ReadToEnd();
            p.WaitForExit();
            return output.Trim();
        }

        /// <summary>Runs the call; the titles of the boxes that appear meanwhile are collected, each box answered with OK (Return).</summary>
        private static T AnswerOk<T>(Func<T> call, List<string> titles)
        {
            var d = Display.Value;
            bool done = false;
            var presser = new Thread(() =>
            {
                while (!Volatile.Read(ref done))
                {
                    Thread.Sleep(500);
                    bool seen = false;
                    foreach (var w in Xdotool("search --onlyvisible --name .").Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries))
                    {
                        var name = Xdotool("getwindowname " + w);
                        if (name != "OK" && name != "") { seen = true; lock (titles) if (!titles.Contains(name)) titles.Add(name); }
                    }
                    // only a box whose title was read is answered: one that opened after the search waits for the next round
                    if (seen) Xdotool("key Return");
                }
            }) { IsBackground = true };
            presser.Start();
            try { return call(); }
            finally { Volatile.Write(ref done, true); presser.Join(); }
        }

        // RNZ-53: the licence edits (load carriers, batches, serial numbers, pallet labelling, pallets) are refused by the
        // licence library: each shows its refusal in a box titled with the module and opens no licence dialog.
        [Fact]
        public void SecurityLicenseEdit_ZeigtVerweigerung()
        {
            var file = PalDatabase.NewFile();
            string[] plugins = { "belnetor.Sage100.Integration.dll", "belnetor.Sage100.Wawi.RENROZO.RealTimeData.dll" };
            var titles = new List<string>();
            var output = new StringWriter();
            var old = Console.Out;
            Console.SetOut(output);
            try
            {
                foreach (var f in new[] { "Ladungstraeger", "Chargenverwaltung", "Seriennummernverwaltung", "Palettenetikettierung", "Palettenverwaltung" })
                    Assert.Equal(0, AnswerOk(() => PalDatabase.Run(file, plugins, "call", "AppLibraryCallSecurity", "SecurityLicenseEdit" + f), titles));
            }
            finally { Console.SetOut(old); }
            Assert.Contains("call AppLibraryCallSecurity.SecurityLicenseEditPalettenverwaltung = \"\"", output.ToString());
            Assert.Equal(new[] { "Ladungsträgerkonten", "Chargenverwaltung", "Seriennummernverwaltung", "Palettenetikettierung", "Palettenverwaltung" }, titles);

            var errors = new Renlarex.OfficeLine.Shared.ApplicationStateInfo();
            belnetor.Sage100.Integration.Security.GetLicense(PalDatabase.Open(file), 39, "Palettenetikettierung", 2, true, false, true, errors);
            Assert.Contains("Für Palettenetikettierung (39) ist keine Lizenz vorhanden.", errors.GetDescriptionSummary());
        }
    }
}
