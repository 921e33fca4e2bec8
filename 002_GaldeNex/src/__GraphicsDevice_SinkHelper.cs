/*
 * Event sink class implementing __GraphicsDevice; its public m_dwCookie field starts at zero when
 * constructed.
 */
namespace GaldeNex
{
    using System.Runtime.InteropServices;

    [ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FHidden)]
    public sealed class __GraphicsDevice_SinkHelper : __GraphicsDevice
    {
        public int m_dwCookie;

        internal __GraphicsDevice_SinkHelper()
        {
            m_dwCookie = 0;
        }
    }
}
