/*
 * Implements IMediaHelper with UWP storage, playback and imaging APIs. It can read an image file's
 * pixel size, play a bundled error sound, copy a stream into a byte array, and re-encode image
 * bytes at a new size. No state is kept between calls, and each method stands alone.
 */
using belnetor.Mde.Next.Data.Services;
using Windows.Media.Core;
using Windows.Media.Playback;
using Windows.Storage;
using Windows.Storage.FileProperties;
using Windows.Storage.Streams;
using Windows.Graphics.Imaging;
using System;
using System.IO;
using System.Runtime.InteropServices.WindowsRuntime;
using System.Threading.Tasks;

namespace belnetor.Mde.Next.UWP.Services
{
    public class MediaHelper : IMediaHelper
    {
        public async Task<Tuple<int, int>> GetOriginalDimensionsAsync(string fileFullPath)
        {
            StorageFile file = await StorageFile.GetFileFromPathAsync(fileFullPath);
            // Width and Height come from the file's image metadata as unsigned values and are then
            // cast to int.
            ImageProperties imageProps = await file.Properties.GetImagePropertiesAsync();

            int originalWidth = (int)imageProps.Width;
            int originalHeight = (int)imageProps.Height;

            return await Task.FromResult(new Tuple<int, int>(originalWidth, originalHeight));
        }

        public void PlaySystemSound()
        {
            // A new MediaPlayer is created on each call and plays the error.mp3 asset packaged
            // with the app.
            MediaPlayer player = new MediaPlayer();
            player.Source = MediaSource.CreateFromUri(new Uri("ms-appx:///Assets/error.mp3"));
            player.Play();
        }

        public byte[] ReadFully(Stream input)
        {
            using (var memoryStream = new MemoryStream())
            {
                // Copying starts at the stream's current position, so only the bytes from there to
                // the end are returned.
                input.CopyTo(memoryStream);
                return memoryStream.ToArray();
            }
        }

        public async Task<byte[]> ResizeImage(byte[] imageData, double width, double height)
        {
            byte[] transformedImage;

            using (var inputMemoryStream = new MemoryStream(imageData))
            using (var randomAccessInputMemoryStream = inputMemoryStream.AsRandomAccessStream())
            using (var inMemoryRandomAccessStream = new InMemoryRandomAccessStream())
            {
                BitmapDecoder bitmapDecoder = await BitmapDecoder.CreateAsync(randomAccessInputMemoryStream);

                // A transcoding encoder keeps the decoded image's format and takes its pixels from
                // the decoder, so only the transform below changes.
                BitmapEncoder bitmapEncoder = await BitmapEncoder.CreateForTranscodingAsync(inMemoryRandomAccessStream, bitmapDecoder);

                bitmapEncoder.BitmapTransform.InterpolationMode = BitmapInterpolationMode.Linear;
                // Both sizes are cast to uint, which drops the fraction (120.7 becomes 120); the
                // image is scaled to exactly this width and height without keeping its aspect
                // ratio.
                bitmapEncoder.BitmapTransform.ScaledHeight = (uint)height;
                bitmapEncoder.BitmapTransform.ScaledWidth = (uint)width;

                // FlushAsync writes the encoded result into the in-memory stream, which is empty
                // until this point.
                await bitmapEncoder.FlushAsync();

                // After writing, the stream position is at the end, so it must go back to 0 before
                // the read below can return any bytes.
                inMemoryRandomAccessStream.Seek(0);

                transformedImage = new byte[inMemoryRandomAccessStream.Size];
                await inMemoryRandomAccessStream.ReadAsync(transformedImage.AsBuffer(), (uint)inMemoryRandomAccessStream.Size, InputStreamOptions.None);
            }

            return await Task.FromResult(transformedImage);
        }
    }
}
