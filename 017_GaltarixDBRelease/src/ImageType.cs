/*
 * Pairs a display description with a CAP_IMAGE_FORMAT value. Both are set only in the constructor
 * and exposed read-only, so an ImageType keeps the values it was created with.
 */
namespace Galtarix.DBRelease
{
    // An image type offered for release: its description and its image format
    internal class ImageType
    {
        private string m_description;
        private Galtarix.CapLib4.Interop.CAP_IMAGE_FORMAT m_type;
        public ImageType(string description, Galtarix.CapLib4.Interop.CAP_IMAGE_FORMAT type)
        {
            m_description = description;
            m_type = type;
        }
        public string Description
        {
            get
            {
                return m_description;
            }
        }
        public Galtarix.CapLib4.Interop.CAP_IMAGE_FORMAT Type
        {
            get
            {
                return m_type;
            }
        }
    }
}
