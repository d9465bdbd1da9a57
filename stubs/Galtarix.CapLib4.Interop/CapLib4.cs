// Stand-in for Galtarix.CapLib4.Interop, the capture library's COM interop: only the image format enum
// that 017's setup utilities store with an image type.
namespace Galtarix.CapLib4.Interop
{
    /// <summary>Image file format of released images.</summary>
    public enum CAP_IMAGE_FORMAT
    {
    }
}
