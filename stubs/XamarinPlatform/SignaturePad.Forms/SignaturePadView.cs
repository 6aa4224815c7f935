// Stand-in for SignaturePad.Forms (signature capture view; not served by NuGet here). No touch
// renderer: strokes are added with AddStroke (what a finger on the pad would draw), and
// GetImageStreamAsync renders them into a real PNG image.
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace SignaturePad.Forms
{
    public enum SignatureImageFormat { Png, Jpeg }

    public class SignaturePadView : Grid
    {
        public static readonly BindableProperty StrokeWidthProperty = BindableProperty.Create(nameof(StrokeWidth), typeof(float), typeof(SignaturePadView), 2f);
        public static readonly BindableProperty StrokeColorProperty = BindableProperty.Create(nameof(StrokeColor), typeof(Color), typeof(SignaturePadView), Color.Black);
        public static readonly BindableProperty ClearTextColorProperty = BindableProperty.Create(nameof(ClearTextColor), typeof(Color), typeof(SignaturePadView), Color.Gray);
        public static readonly BindableProperty CaptionTextProperty = BindableProperty.Create(nameof(CaptionText), typeof(string), typeof(SignaturePadView), "Sign here");

        readonly List<Point[]> _strokes = new List<Point[]>();

        /// <summary>
        /// Tapping this label does nothing here, while in the library it clears the pad.
        /// </summary>
        public SignaturePadView()
        {
            ClearLabel = new Label { Text = "Clear" };
            Children.Add(ClearLabel);
        }

        public float StrokeWidth { get => (float)GetValue(StrokeWidthProperty); set => SetValue(StrokeWidthProperty, value); }
        public Color StrokeColor { get => (Color)GetValue(StrokeColorProperty); set => SetValue(StrokeColorProperty, value); }
        public Color ClearTextColor { get => (Color)GetValue(ClearTextColorProperty); set => SetValue(ClearTextColorProperty, value); }
        public string CaptionText { get => (string)GetValue(CaptionTextProperty); set => SetValue(CaptionTextProperty, value); }
        public Label ClearLabel { get; }
        public bool IsBlank => _strokes.Count == 0;
        public IEnumerable<IEnumerable<Point>> Strokes => _strokes;

        public event EventHandler StrokeCompleted;
        public event EventHandler Cleared;

        public void AddStroke(IEnumerable<Point> points)
        {
            _strokes.Add(points.ToArray());
            StrokeCompleted?.Invoke(this, EventArgs.Empty);
        }

        public void Clear()
        {
            _strokes.Clear();
            Cleared?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>The strokes as an image; null when nothing was drawn.</summary>
        public Task<Stream> GetImageStreamAsync(SignatureImageFormat format, Color strokeColor, Color fillColor, bool shouldCrop = true, bool keepAspectRatio = true)
        {
            if (IsBlank) return Task.FromResult<Stream>(null);
            // format, keepAspectRatio and StrokeWidth are not used, so the result is always a PNG
            // with one-pixel lines, where the library honours JPEG, the aspect ratio and the
            // stroke width.
            var pts = _strokes.SelectMany(s => s).ToList();
            double minX = shouldCrop ? pts.Min(p => p.X) : 0, minY = shouldCrop ? pts.Min(p => p.Y) : 0;
            int w = (int)Math.Ceiling(pts.Max(p => p.X) - minX) + 1, h = (int)Math.Ceiling(pts.Max(p => p.Y) - minY) + 1;
            var px = new byte[h, w];
            foreach (var s in _strokes)
                for (int i = 0; i < s.Length; i++)
                {
                    var a = s[i]; var b = i + 1 < s.Length ? s[i + 1] : a;
                    int n = (int)Math.Max(1, Math.Max(Math.Abs(b.X - a.X), Math.Abs(b.Y - a.Y)));
                    for (int k = 0; k <= n; k++)
                        px[(int)(a.Y + (b.Y - a.Y) * k / n - minY), (int)(a.X + (b.X - a.X) * k / n - minX)] = 1;
                }
            return Task.FromResult<Stream>(new MemoryStream(Png(px, w, h, strokeColor, fillColor)));
        }

        static byte[] Png(byte[,] px, int w, int h, Color ink, Color fill)
        {
            var raw = new MemoryStream();
            for (int y = 0; y < h; y++)
            {
                raw.WriteByte(0);
                for (int x = 0; x < w; x++)
                {
                    var c = px[y, x] == 1 ? ink : fill;
                    raw.WriteByte((byte)(c.R * 255)); raw.WriteByte((byte)(c.G * 255)); raw.WriteByte((byte)(c.B * 255));
                }
            }
            var z = new MemoryStream();
            z.WriteByte(0x78); z.WriteByte(0x9C);
            using (var d = new DeflateStream(z, CompressionLevel.Optimal, true)) raw.WriteTo(d);
            uint a = 1, b = 0;
            foreach (var x in raw.ToArray()) { a = (a + x) % 65521; b = (b + a) % 65521; }
            Be(z, (b << 16) | a);
            var o = new MemoryStream();
            o.Write(new byte[] { 137, 80, 78, 71, 13, 10, 26, 10 }, 0, 8);
            var hdr = new MemoryStream(); Be(hdr, (uint)w); Be(hdr, (uint)h); hdr.Write(new byte[] { 8, 2, 0, 0, 0 }, 0, 5);
            Chunk(o, "IHDR", hdr.ToArray()); Chunk(o, "IDAT", z.ToArray()); Chunk(o, "IEND", new byte[0]);
            return o.ToArray();
        }

        static void Be(Stream s, uint v) { s.WriteByte((byte)(v >> 24)); s.WriteByte((byte)(v >> 16)); s.WriteByte((byte)(v >> 8)); s.WriteByte((byte)v); }

        static void Chunk(Stream s, string type, byte[] data)
        {
            var td = System.Text.Encoding.ASCII.GetBytes(type).Concat(data).ToArray();
            Be(s, (uint)data.Length); s.Write(td, 0, td.Length);
            uint crc = 0xFFFFFFFF;
            foreach (var x in td) { crc ^= x; for (int k = 0; k < 8; k++) crc = (crc & 1) != 0 ? 0xEDB88320 ^ (crc >> 1) : crc >> 1; }
            Be(s, crc ^ 0xFFFFFFFF);
        }
    }
}
