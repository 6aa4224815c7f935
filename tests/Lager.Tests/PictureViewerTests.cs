/*
 * Checks that the picture dialog shows a single picture in a view sized to it and several pictures
 * in a grid. The test starts an Xvfb display so WinForms can open windows, and fills a
 * BilderFormManager with generated PNGs for each case. ShowAndInspect then polls for the visible
 * form while the modal ShowDialogPicture call runs, asserts inside the timer tick and closes the
 * form. Any assertion failure is held until the dialog returns and is rethrown there.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using belnetor.Sage100.Integration.Picture;
using Xunit;

namespace Lager.Tests
{
    public class PictureViewerTests
    {
        /// <summary>
        /// Makes a solid-colour PNG of the given size as the picture bytes for
        /// AddPictureToCollection.
        /// </summary>
        private static byte[] Png(int w, int h)
        {
            using (var bmp = new Bitmap(w, h))
            using (var ms = new MemoryStream())
            {
                using (var g = Graphics.FromImage(bmp)) g.Clear(Color.SteelBlue);
                bmp.Save(ms, ImageFormat.Png);
                return ms.ToArray();
            }
        }

        /// <summary>Shows the dialog on a private X server (Xvfb) and hands the open form to inspect before it is closed.</summary>
        private static void ShowAndInspect(BilderFormManager manager, Action<Form> inspect)
        {
            // A WinForms timer ticks on the UI thread inside the dialog's modal message loop, so
            // it can reach the form while ShowDialogPicture blocks.
            var timer = new Timer { Interval = 300 };
            Exception failure = null;
            timer.Tick += (s, e) =>
            {
                var form = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible);
                // The dialog is not visible yet; the next tick, 300 ms later, looks again.
                if (form == null) return;
                // Stopped before inspecting so a later tick cannot inspect the form a second time
                // while it closes.
                timer.Stop();
                // An exception thrown in a tick would land in the message loop, so it is kept and
                // rethrown once the dialog has returned.
                try { inspect(form); } catch (Exception ex) { failure = ex; }
                // Closing the form ends ShowDialogPicture, which lets the test go on.
                form.Close();
            };
            timer.Start();
            manager.ShowDialogPicture();
            timer.Dispose();
            if (failure != null) throw failure;
        }

        // CORE-36: MDE pictures of a document: one picture opens the single view sized to it, several open the grid.
        [Fact]
        public void BilderForm_SingleAndGrid()
        {
            var xvfb = Process.Start(new ProcessStartInfo("Xvfb", ":93 -screen 0 1280x1024x24 -nolisten tcp") { UseShellExecute = false, RedirectStandardError = true });
            try
            {
                // Gives Xvfb 1.5 s to start before WinForms connects to display :93.
                System.Threading.Thread.Sleep(1500);
                Environment.SetEnvironmentVariable("DISPLAY", ":93");

                var single = new BilderFormManager();
                single.AddPictureToCollection(1, "Palette", Png(400, 300));
                ShowAndInspect(single, form =>
                {
                    var pic = form.Controls.OfType<PictureBox>().Single();
                    Assert.Equal(new Size(400, 300), pic.Image.Size);
                    // The 400x300 picture yields a 425x350 window, 25 px wider and 50 px taller
                    // than the image.
                    Assert.Equal(new Size(425, 350), form.Size);
                });

                var grid = new BilderFormManager();
                grid.AddPictureToCollection(1, "Palette", Png(40, 30));
                grid.AddPictureToCollection(2, "Etikett", Png(40, 30));
                ShowAndInspect(grid, form => Assert.Equal(2, form.Controls.OfType<DataGridView>().Single(g => g.Name == "grdBilder").Rows.Count));
            }
            finally
            {
                // Stops the X server even when an assertion failed.
                if (!xvfb.HasExited) xvfb.Kill();
            }
        }
    }
}
