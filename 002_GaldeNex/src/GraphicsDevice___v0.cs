/*
 * Declares a hidden COM interface whose first ten members match _GraphicsDevice one for one, with
 * the same dispatch IDs in the same order. It adds three more: a read-only RealDevice returned as
 * an IDispatch object, and setters for Connector and DeviceName that have no matching getters. A
 * ComImport interface's declaration order fixes each method's vtable slot, so members must not be
 * reordered, inserted or removed unless the COM type changes to match.
 */
namespace GaldeNex
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// ComConversionLoss marks that the managed signatures do not carry all of the COM type
    /// information.
    /// </summary>
    [ComImport, ComConversionLoss, TypeLibType(TypeLibTypeFlags.FHidden), Guid("C0CC0307-8E07-440E-971D-77ECD3AC6E99")]
    public interface GraphicsDevice___v0
    {
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6003000A)]
        void AddToConnector();
        [DispId(0x6003000B), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void RemoveFromConnector();
        [DispId(0x6803000F), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), SpecialName][return: ComAliasName("stdole.OLE_COLOR")]
        uint get_BackColor();
        [DispId(0x6803000F), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), SpecialName]
        void set_BackColor([In, Out, ComAliasName("stdole.OLE_COLOR")] ref uint value);
        [DispId(0x6803000E), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), SpecialName][return: ComAliasName("stdole.OLE_COLOR")]
        uint get_BorderColor();
        [DispId(0x6803000E), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), SpecialName]
        void set_BorderColor([In, Out, ComAliasName("stdole.OLE_COLOR")] ref uint value);
        [DispId(0x6803000D), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), SpecialName][return: ComAliasName("stdole.OLE_COLOR")]
        uint get_FillColor();
        [DispId(0x6803000D), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), SpecialName]
        void set_FillColor([ComAliasName("stdole.OLE_COLOR"), In, Out] ref uint value);
        [DispId(0x6803000C), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), SpecialName][return: ComAliasName("stdole.OLE_COLOR")]
        uint get_ForeColor();
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6803000C), SpecialName]
        void set_ForeColor([ComAliasName("stdole.OLE_COLOR"), Out, In] ref uint value);

        /// <summary>
        /// The getter marshals the returned object as an IDispatch pointer, and there is no setter,
        /// so the property is read-only from managed code.
        /// </summary>
        [DispId(0x68030008)]
        object RealDevice { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x68030008)] [return: MarshalAs(UnmanagedType.IDispatch)] get; }

        /// <summary>
        /// The value is write-only here. It is passed by reference as an IDispatch pointer, so
        /// whatever the COM side leaves in it is copied back to the caller's variable.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x68030007), SpecialName]
        void set_Connector([In, Out, MarshalAs(UnmanagedType.IDispatch)] ref object value);

        /// <summary>
        /// The string is marshaled as a BSTR both in and out, so the caller's variable receives
        /// whatever string the COM side leaves there.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x68030006), SpecialName]
        void set_DeviceName([In, Out, MarshalAs(UnmanagedType.BStr)] ref string value);
    }
}
