namespace GaldeNex
{
    using System.Runtime.InteropServices;

    /// <summary>
    /// Event interface of the coclass, empty as its source interface is.
    /// </summary>
    [ComVisible(false), TypeLibType(TypeLibTypeFlags.FHidden)]
    public interface __GraphicsDevice_Event
    {
    }
}
