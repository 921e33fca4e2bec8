/*
 * Declares the hidden dual COM interface that GraphicsDeviceClass implements, so its members can
 * be reached either through the vtable or by dispatch ID. It carries two parameterless connector
 * methods and four OLE_COLOR properties written as get_/set_ pairs. Each pair shares one dispatch
 * ID, so late-bound callers see a single property. Declaration order fixes vtable slots, so
 * reordering members breaks early-bound calls.
 */
namespace GaldeNex
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [ComImport, TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable), Guid("0A898677-E424-414A-8DD0-D70BD52A9738"), ComConversionLoss]
    public interface _GraphicsDevice
    {
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6003000A)]
        void AddToConnector();
        [DispId(0x6003000B), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void RemoveFromConnector();
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), SpecialName][return: ComAliasName("stdole.OLE_COLOR")][DispId(0x6803000F)]
        uint get_BackColor();
        /// <summary>
        /// An OLE_COLOR value travels as an unsigned 32-bit integer. The setter takes it by
        /// reference with In and Out, so the value is sent to the COM object and then copied back
        /// into the caller's variable.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), SpecialName, DispId(0x6803000F)]
        void set_BackColor([In, Out, ComAliasName("stdole.OLE_COLOR")] ref uint value);
        [DispId(0x6803000E), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), SpecialName][return: ComAliasName("stdole.OLE_COLOR")]
        uint get_BorderColor();
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), SpecialName, DispId(0x6803000E)]
        void set_BorderColor([Out, In, ComAliasName("stdole.OLE_COLOR")] ref uint value);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), SpecialName][return: ComAliasName("stdole.OLE_COLOR")][DispId(0x6803000D)]
        uint get_FillColor();
        [DispId(0x6803000D), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), SpecialName]
        void set_FillColor([ComAliasName("stdole.OLE_COLOR"), Out, In] ref uint value);
        [DispId(0x6803000C), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), SpecialName][return: ComAliasName("stdole.OLE_COLOR")]
        uint get_ForeColor();
        [DispId(0x6803000C), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), SpecialName]
        void set_ForeColor([Out, In, ComAliasName("stdole.OLE_COLOR")] ref uint value);
    }
}
