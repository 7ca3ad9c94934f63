using System.Drawing;
using System.Drawing.Imaging;

using BeldeVel.Core.WinForms.Helpers;

using System;
using System.Windows.Forms;

namespace BeldeVel.Core.WinForms.Helpers
{
    /// <summary>
    /// Example Usage:
    /// Base64ImageBinding ib = new Base64ImageBinding("Image", this.emoticonStore1, "MadnessMask.Base64Image");
    /// emoticonIcon.DataBindings.Add(ib);
    /// </summary>
    public class Base64ImageBinding
    {
        /// <summary>
        /// A parse result exactly equal to this string is stored as an empty string instead of
        /// image data.
        /// </summary>
        const string EMPTY_IMAGE_BASE64 = "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAABGdBTUEAALGPC/xhBQAAAAlwSFlzAAAOwgAADsIBFShKgAAAABp0RVh0U29mdHdhcmUAUGFpbnQuTkVUIHYzLjUuMTFH80I3AAAADUlEQVQYV2P4//8/AwAI/AL+iF8G4AAAAABJRU5ErkJggg";

        /// <summary>
        /// No image: Mono takes only an Image from Format, .NET shows none for the DataSourceNullValue.
        /// </summary>
        static readonly Image NO_IMAGE = new Bitmap(1, 1);

        string propertyName;
        object dataSource;
        string dataMember;

        public Base64ImageBinding(string propertyName, object dataSource, string dataMember)
        {
            this.propertyName = propertyName;
            this.dataSource = dataSource;
            this.dataMember = dataMember;
        }

        /// <summary>
        /// The conversion builds a new Binding each time, with both handlers attached.
        /// OnPropertyChanged writes back to the source as soon as the control property changes.
        /// </summary>
        public static implicit operator Binding(Base64ImageBinding eb) {
            Binding b = new Binding(eb.propertyName, eb.dataSource, eb.dataMember, true, DataSourceUpdateMode.OnPropertyChanged);
            b.DataSourceNullValue = NO_IMAGE;
            b.Format += new ConvertEventHandler(HandleImageBindingFormat);
            b.Parse += new ConvertEventHandler(HandleImageBindingParse);
            return b;
        }
        /// <summary>
        /// A null, empty or undecodable value shows no image.
        /// </summary>
        private static void HandleImageBindingFormat(object sender, ConvertEventArgs e)
        {
            // Gets called when the image is displayed
            Image? img = ImageHelpers.Base64ToImage((string)e.Value);
            if (img == null) {
                e.Value = NO_IMAGE; return;
            }
            e.Value = img;
        }
        /// <summary>
        /// Null or DBNull from the control is stored as an empty string, never as null.
        /// </summary>
        private static void HandleImageBindingParse(object sender, ConvertEventArgs e)
        {
            // Called when the image changes and the we want to save the data
            if (e.Value == null || e.Value == DBNull.Value || e.Value == NO_IMAGE) {
                e.Value = "";
                return;
            }
            string? base64 = ImageHelpers.ImageToBase64((Image)e.Value, ImageFormat.Png);
            // A result equal to EMPTY_IMAGE_BASE64 is also stored as an empty string.
            if (base64 == null || base64 == EMPTY_IMAGE_BASE64) {
                e.Value = "";
                return;
            }
            e.Value = base64;
        }
    }
}
