/*
 * Declares a managed wrapper for a COM graphics device control. Its methods have no managed body:
 * the runtime forwards each call to the COM object through the interfaces the class implements.
 * Callers read and write four OLE_COLOR values (back, border, fill and fore) as get_/set_ method
 * pairs, and can call two parameterless connector methods. The class also names an event source
 * interface, so event sinks can be attached to the same object.
 */
namespace GaldeNex
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// The ComSourceInterfaces string names the event interface in the attribute's null-terminated
    /// list format. ClassInterfaceType.None means no extra class interface is generated, so callers
    /// reach members only through the listed interfaces.
    /// </summary>
    [ComImport, TypeLibType(TypeLibTypeFlags.FControl), Guid("A3B385A8-BD93-4FB8-AB30-FDDE9320E0B0"), ComSourceInterfaces("GaldeNex.__GraphicsDevice\0\0"), ClassInterface(ClassInterfaceType.None)]
    public class GraphicsDeviceClass : _GraphicsDevice, GraphicsDevice, __GraphicsDevice_Event
    {
        [DispId(0x6003000A), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void AddToConnector();
        [DispId(0x6003000B), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void RemoveFromConnector();
        [DispId(0x6803000F), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), SpecialName][return: ComAliasName("stdole.OLE_COLOR")]
        public virtual extern uint get_BackColor();
        [DispId(0x6803000F), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), SpecialName]
        public virtual extern void set_BackColor([In, Out, ComAliasName("stdole.OLE_COLOR")] ref uint value);
        [DispId(0x6803000E), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), SpecialName][return: ComAliasName("stdole.OLE_COLOR")]
        public virtual extern uint get_BorderColor();
        [DispId(0x6803000E), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), SpecialName]
        public virtual extern void set_BorderColor([In, Out, ComAliasName("stdole.OLE_COLOR")] ref uint value);
        [DispId(0x6803000D), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), SpecialName][return: ComAliasName("stdole.OLE_COLOR")]
        public virtual extern uint get_FillColor();
        [DispId(0x6803000D), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), SpecialName]
        public virtual extern void set_FillColor([In, Out, ComAliasName("stdole.OLE_COLOR")] ref uint value);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6803000C), SpecialName][return: ComAliasName("stdole.OLE_COLOR")]
        public virtual extern uint get_ForeColor();
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6803000C), SpecialName]
        public virtual extern void set_ForeColor([In, Out, ComAliasName("stdole.OLE_COLOR")] ref uint value);
    }
}
