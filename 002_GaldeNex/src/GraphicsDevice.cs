namespace GaldeNex
{
    using System.Runtime.InteropServices;

    /// <summary>
    /// Coclass interface: `new GraphicsDevice()` creates a GraphicsDeviceClass.
    /// </summary>
    [ComImport, Guid("0A898677-E424-414A-8DD0-D70BD52A9738"), CoClass(typeof(GraphicsDeviceClass))]
    public interface GraphicsDevice : _GraphicsDevice
    {
    }
}
