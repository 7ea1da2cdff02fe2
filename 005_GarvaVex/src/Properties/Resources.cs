using System;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Windows.Forms;

namespace GarvaVex.Properties
{
    /// <summary>The project's images, read from the pictures embedded in the assembly.</summary>
    internal static class Resources
    {
        internal static Bitmap OK => Immagine("OK");

        internal static Bitmap Immagine(string nome) =>
            new Bitmap(typeof(Resources).Assembly.GetManifestResourceStream("GarvaVex.Resources." + nome + ".png"));
    }

    /// <summary>
    /// The palette's image list as its form's resources hold it: read back, it becomes the
    /// streamer of an image list of the embedded pictures LINEDARK, OK, KO and DOC, in that order.
    /// </summary>
    [Serializable]
    internal sealed class ImmaginiPalette : IObjectReference
    {
        public object GetRealObject(StreamingContext context)
        {
            Image[] immagini = new[] { "LINEDARK", "OK", "KO", "DOC" }.Select(Resources.Immagine).ToArray();
            var lista = new ImageList { ColorDepth = ColorDepth.Depth8Bit };
            lista.Images.AddRange(immagini);
            ImageListStreamer streamer = lista.ImageStream;
            // Mono's streamer of a live list keeps no pictures of its own (only a read one does):
            // they are given to it here, so that the form's list gets them.
            const BindingFlags privato = BindingFlags.NonPublic | BindingFlags.Instance;
            FieldInfo campo = typeof(ImageListStreamer).GetField("images", privato);
            if (campo != null && campo.GetValue(streamer) == null)
            {
                campo.SetValue(streamer, immagini);
                typeof(ImageListStreamer).GetField("image_size", privato)?.SetValue(streamer, lista.ImageSize);
            }
            return streamer;
        }
    }
}
