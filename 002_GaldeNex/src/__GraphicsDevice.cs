namespace GaldeNex
{
    using System.Runtime.InteropServices;

    /// <summary>
    /// Event source interface of the coclass; the device declares no events.
    /// </summary>
    [ComImport, InterfaceType(ComInterfaceType.InterfaceIsIDispatch), TypeLibType(TypeLibTypeFlags.FHidden), Guid("865E5319-CEED-4AF2-9C18-DE84BB377CD9")]
    public interface __GraphicsDevice
    {
    }
}
