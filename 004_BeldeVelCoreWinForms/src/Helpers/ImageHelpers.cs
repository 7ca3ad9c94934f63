/*
 * Converts images to and from base64 strings of their encoded file bytes. Decoding returns null
 * rather than throwing when the string is empty, is not base64, or is not an image.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;

namespace BeldeVel.Core.WinForms.Helpers
{
    public static class ImageHelpers
    {
        public static string? ImageToBase64(Image image, ImageFormat format)
        {
            // A null image yields an empty string, not null.
            if (image == null) {
                return "";
            }

            using (MemoryStream ms = new MemoryStream())
            {
                // The whole encoded file in the chosen format is base64-encoded, so
                // ImageFormat.Png gives PNG file bytes.
                image.Save(ms, format);
                return Convert.ToBase64String(ms.ToArray());
            }
        }

        public static Image? Base64ToImage(string base64String)
        {
            if (base64String == null || string.IsNullOrEmpty(base64String))
            {
                return null;
            }
            byte[] byteBuffer = null;
            try
            {
                // Invalid base64 returns null instead of throwing.
                byteBuffer = Convert.FromBase64String(base64String);
            }
            catch (Exception ex)
            {
                return null;
            }

            // The stream stays open for the lifetime of the returned image.
            MemoryStream memoryStream = new MemoryStream(byteBuffer, 0, byteBuffer.Length);
            {
                memoryStream.Write(byteBuffer, 0, byteBuffer.Length);
                Image? img = null;
                try
                {
                    // Undecodable image bytes also return null; true asks GDI+ to apply embedded
                    // colour management.
                    img = Image.FromStream(memoryStream, true);
                }
                catch (Exception ex)
                {
                    return null;
                }
                return img;
            }
        }
    }
}
